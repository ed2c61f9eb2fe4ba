using EvteTo.VimAutomation.Sdk.Types.V1;

namespace EvteTo.VimAutomation.ViCore.Types.V1.Srm
{
   /// <summary>
   /// A connection to a recovery server, as Connect-SrmServer writes it.
   /// </summary>
   public interface SrmServer : VIConnection
   {
   }
}
