using System;
using EvteTo.VimAutomation.Sdk.Types.V1.ErrorHandling.VimException;

namespace EvteTo.VimAutomation.Sdk.Util10.ErrorHandling
{
   public static class ExceptionHelper
   {
      /// <summary>
      /// The error ends the whole command, whichever connection's work raised it.
      /// </summary>
      public static T MakeDistributedTerminatingError<T>(T exception) where T : VimException
      {
         exception.Severity = VimExceptionSeverity.Terminating;
         return exception;
      }

      /// <summary>
      /// The exception as an error of the module that ends the whole command.
      /// </summary>
      public static VimException MakeDistributedTerminatingError(Exception exception)
      {
         return new VimException(exception.GetType().Name, ErrorCategory.NotSpecified, exception.Message, VimExceptionSeverity.Terminating,
            innerException: exception);
      }

      /// <summary>
      /// An error the module raises itself: its text is the resource of the error id formatted with
      /// args, its type exceptionType (VimException, or a subclass with VimException's constructor).
      /// </summary>
      public static VimException CreateClientSideException(string errorId, ErrorCategory category, object targetObject,
         Exception innerException, Type exceptionType, ResourceService resourceService, string recommendedAction, params object[] args)
      {
         string message = resourceService.GetString(errorId, args ?? new object[0]);
         return (VimException)Activator.CreateInstance(exceptionType, errorId, category, message, VimExceptionSeverity.Error,
            targetObject, innerException, recommendedAction, null);
      }
   }
}
