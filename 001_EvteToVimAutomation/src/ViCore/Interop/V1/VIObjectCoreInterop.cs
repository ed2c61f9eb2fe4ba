using EvteTo.VimAutomation.ViCore.Types.V1;

namespace EvteTo.VimAutomation.ViCore.Interop.V1
{
   /// <summary>
   /// An object of a management server, with the client of the connection it came from.
   /// </summary>
   public interface VIObjectCoreInterop : EvteTo.VimAutomation.Sdk.Interop.V1.VIObjectCoreInterop
   {
      VIAutomation Client { get; }
   }

   public interface VIServerInterop : VIServer, VIObjectInterop
   {
   }
}
