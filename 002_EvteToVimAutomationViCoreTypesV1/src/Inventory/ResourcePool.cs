namespace EvteTo.VimAutomation.ViCore.Types.V1.Inventory
{
   /// <summary>
   /// A resource pool of a cluster or a standalone host, holding VMs and child pools.
   /// </summary>
   public interface ResourcePool : VIContainer
   {
   }
}
