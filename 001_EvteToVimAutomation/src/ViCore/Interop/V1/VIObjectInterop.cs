using EvteTo.VimAutomation.Sdk.Types.V1;

namespace EvteTo.VimAutomation.ViCore.Interop.V1
{
   /// <summary>
   /// The inside view of a named object of a management server.
   /// </summary>
   public interface VIObjectInterop : VIObject, VIObjectCoreInterop
   {
   }
}
