using EvteTo.VimAutomation.Sdk.Types.V1;

namespace EvteTo.VimAutomation.ViCore.Types.V1.VM
{
   /// <summary>
   /// A snapshot of a virtual machine.
   /// </summary>
   public interface Snapshot : VIObject
   {
   }
}
