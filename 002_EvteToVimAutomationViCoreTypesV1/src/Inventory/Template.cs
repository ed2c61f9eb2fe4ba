using EvteTo.VimAutomation.Sdk.Types.V1;

namespace EvteTo.VimAutomation.ViCore.Types.V1.Inventory
{
   /// <summary>
   /// A template of virtual machines.
   /// </summary>
   public interface Template : VIObject
   {
   }
}
