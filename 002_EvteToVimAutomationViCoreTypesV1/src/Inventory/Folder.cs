namespace EvteTo.VimAutomation.ViCore.Types.V1.Inventory
{
   /// <summary>
   /// A folder of the inventory: of datacenters, or in a datacenter of VMs, hosts, datastores or networks.
   /// </summary>
   public interface Folder : VIContainer
   {
   }
}
