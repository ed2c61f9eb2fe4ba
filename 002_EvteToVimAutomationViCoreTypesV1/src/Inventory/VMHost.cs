using EvteTo.VimAutomation.ViCore.Types.V1.Host;

namespace EvteTo.VimAutomation.ViCore.Types.V1.Inventory
{
   /// <summary>
   /// A host; State tells whether it is connected, in maintenance mode or out of reach.
   /// </summary>
   public interface VMHost : VIContainer
   {
      VMHostState State { get; }
   }
}
