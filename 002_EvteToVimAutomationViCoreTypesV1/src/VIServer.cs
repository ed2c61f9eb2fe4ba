using EvteTo.VimAutomation.Sdk.Types.V1;

namespace EvteTo.VimAutomation.ViCore.Types.V1
{
   /// <summary>
   /// A connection to a management server, as Connect-VIServer writes it; it is also an object of
   /// that server (Get-View gives its service instance).
   /// </summary>
   public interface VIServer : VIConnection, VIObject
   {
      new string Name { get; }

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
