namespace EvteTo.VimAutomation.ViCore.Types.V1.Inventory
{
   /// <summary>
   /// A datacenter: its folders hold its VMs, hosts, clusters, datastores and networks.
   /// </summary>
   public interface Datacenter : VIContainer
   {
   }
}
