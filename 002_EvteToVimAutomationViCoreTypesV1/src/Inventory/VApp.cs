namespace EvteTo.VimAutomation.ViCore.Types.V1.Inventory
{
   /// <summary>
   /// A virtual appliance: VMs managed as one.
   /// </summary>
   public interface VApp : VIContainer
   {
   }
}
