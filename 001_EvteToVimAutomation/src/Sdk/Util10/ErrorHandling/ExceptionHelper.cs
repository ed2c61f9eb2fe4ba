using EvteTo.VimAutomation.Sdk.Types.V1.ErrorHandling.VimException;

namespace EvteTo.VimAutomation.Sdk.Util10.ErrorHandling
{
   public static class ExceptionHelper
   {
      /// <summary>
      /// The error ends the whole command, whichever connection's work raised it.
      /// </summary>
      public static VimException MakeDistributedTerminatingError(VimException exception)
      {
         exception.Severity = VimExceptionSeverity.Terminating;
         return exception;
      }
   }
}
