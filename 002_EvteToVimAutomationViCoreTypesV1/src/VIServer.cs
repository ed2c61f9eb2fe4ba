using EvteTo.VimAutomation.Sdk.Types.V1;

namespace EvteTo.VimAutomation.ViCore.Types.V1
{
   /// <summary>
   /// A connection to a management server, as Connect-VIServer writes it.
   /// </summary>
   public interface VIServer : VIConnection
   {
      int Port { get; }

      string User { get; }
   }

   /// <summary>
   /// Whether a new connection joins the default servers (Multiple) or replaces them (Single).
   /// </summary>
   public enum DefaultVIServerMode
   {
      Single,
      Multiple,
   }
}
