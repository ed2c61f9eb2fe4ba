using EvteTo.VimAutomation.Sdk.Types.V1;

namespace EvteTo.VimAutomation.ViCore.Types.V1.Inventory
{
   /// <summary>
   /// An inventory object that holds others: a location to search under.
   /// </summary>
   public interface VIContainer : VIObject
   {
   }
}
