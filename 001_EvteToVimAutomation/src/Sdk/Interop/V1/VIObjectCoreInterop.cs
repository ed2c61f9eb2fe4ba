using EvteTo.VimAutomation.Sdk.Types.V1;

namespace EvteTo.VimAutomation.Sdk.Interop.V1
{
   /// <summary>
   /// The inside view of an object the module hands out.
   /// </summary>
   public interface VIObjectCoreInterop : VIObjectCore
   {
   }
}
