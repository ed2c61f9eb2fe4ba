namespace EvteTo.VimAutomation.ViCore.Types.V1.Inventory
{
   /// <summary>
   /// A cluster of hosts, with the resource pools they share.
   /// </summary>
   public interface Cluster : VIContainer
   {
   }
}
