namespace EvteTo.VimAutomation.ViCore.Types.V1.Host
{
   /// <summary>
   /// The state of a host: connected to its server, in maintenance mode, disconnected or not responding.
   /// </summary>
   public enum VMHostState
   {
      Connected,
      Disconnected,
      NotResponding,
      Maintenance,
   }
}
