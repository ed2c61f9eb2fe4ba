using EvteTo.VimAutomation.Sdk.Types.V1;

namespace EvteTo.VimAutomation.ViCore.Types.V1.Host.Networking
{
   /// <summary>
   /// A standard switch of one host.
   /// </summary>
   public interface VirtualSwitch : VIObject
   {
   }
}
