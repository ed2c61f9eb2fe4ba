namespace EvteTo.VimAutomation.Logging.SoapInterceptor
{
   /// <summary>
   /// Marks where a command's calls to its servers begin and end, for the log of those calls when it is
   /// enabled. No setting of the module enables that log, so there is nothing to start or stop.
   /// </summary>
   public static class LoggingHelper
   {
      public static void StartLogging()
      {
      }

      public static void StopLogging()
      {
      }
   }
}
