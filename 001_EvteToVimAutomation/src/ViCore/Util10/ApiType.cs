namespace EvteTo.VimAutomation.ViCore.Util10
{
   /// <summary>
   /// The kind of server a connection reaches, as the server's about information names it: a
   /// management server (VirtualCenter) or a host's own endpoint (HostAgent).
   /// </summary>
   public enum ApiType
   {
      VirtualCenter,
      HostAgent,
   }
}
