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
      /// The value and the values it may take are told by the message; parameterName names the
      /// parameter whose argument it is.
      /// </summary>
      public InvalidArgument(string errorId, ErrorCategory errorCategory, string message, VimExceptionSeverity severity,
         object targetObject, Exception innerException, string recommendedAction, string connectionId,
         object value, object validValues, string parameterName)
         : this(errorId, errorCategory, message, severity, targetObject, innerException, recommendedAction, connectionId)
      {
         ParameterName = parameterName;
      }

      public string ParameterName { get; }
   }
}
