using System;
using EvteTo.VimAutomation.Sdk.Types.V1.ErrorHandling.VimException;

namespace EvteTo.VimAutomation.ViCore.Types.V1.ErrorHandling
{
   /// <summary>
   /// An argument that the command cannot work with.
   /// </summary>
   public class InvalidArgument : VimException
   {
      public InvalidArgument(string errorId, ErrorCategory errorCategory, string message,
         VimExceptionSeverity severity = VimExceptionSeverity.Error, object targetObject = null,
         Exception innerException = null, string recommendedAction = null, string connectionId = null)
         : base(errorId, errorCategory, message, severity, targetObject, innerException, recommendedAction, connectionId)
      {
      }

      /// <summary>
      /// The error of one parameter; the value it was given is the error's target when no other is.
      /// </summary>
      public InvalidArgument(string errorId, ErrorCategory errorCategory, string message, VimExceptionSeverity severity,
         object targetObject, Exception innerException, string recommendedAction, string connectionId, object argumentValue,
         object validValues, string parameterName)
         : this(errorId, errorCategory, message, severity, targetObject ?? argumentValue, innerException, recommendedAction, connectionId)
      {
         ParameterName = parameterName;
      }

      public string ParameterName { get; }
   }
}
