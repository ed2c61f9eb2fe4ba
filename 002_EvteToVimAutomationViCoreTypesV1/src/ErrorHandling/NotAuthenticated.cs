/*
 * Defines the error type for a call made after its connection's session has ended. It adds nothing
 * to VimException and passes every argument straight to it.
 */
using System;
using EvteTo.VimAutomation.Sdk.Types.V1.ErrorHandling.VimException;

namespace EvteTo.VimAutomation.ViCore.Types.V1.ErrorHandling
{
   /// <summary>
   /// A call on a connection whose session has ended.
   /// </summary>
   public class NotAuthenticated : VimException
   {
      /// <summary>
      /// Only the first three arguments are required; the others default to Error severity and
      /// null.
      /// </summary>
      public NotAuthenticated(string errorId, ErrorCategory errorCategory, string message,
         VimExceptionSeverity severity = VimExceptionSeverity.Error, object targetObject = null,
         Exception innerException = null, string recommendedAction = null, string connectionId = null)
         : base(errorId, errorCategory, message, severity, targetObject, innerException, recommendedAction, connectionId)
      {
      }
   }
}
