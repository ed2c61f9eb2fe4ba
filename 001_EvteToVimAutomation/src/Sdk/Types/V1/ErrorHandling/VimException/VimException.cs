using System;
using System.Management.Automation;

namespace EvteTo.VimAutomation.Sdk.Types.V1.ErrorHandling.VimException
{
   /// <summary>
   /// Error categories of the module; each has the name of the PowerShell category it maps to.
   /// </summary>
   public enum ErrorCategory
   {
      NotSpecified,
      ConnectionError,
      AuthenticationError,
      InvalidArgument,
      InvalidOperation,
      ObjectNotFound,
      OperationTimeout,
      SecurityError,
   }

   /// <summary>
   /// Only Terminating ends the command; SEVERITY_ERROR_NOT_RECOVERABLE is an error the command
   /// cannot mend itself, written like any other error.
   /// </summary>
   public enum VimExceptionSeverity
   {
      Warning,
      Error,
      Terminating,
      SEVERITY_ERROR_NOT_RECOVERABLE,
   }

   /// <summary>
   /// The module's error: the error service writes it as a non-terminating error unless its
   /// severity is Terminating. PowerShell reads its ErrorRecord when it ends a command.
   /// </summary>
   public class VimException : Exception, IContainsErrorRecord
   {
      public VimException(string errorId, ErrorCategory errorCategory, string message,
         VimExceptionSeverity severity = VimExceptionSeverity.Error, object targetObject = null,
         Exception innerException = null, string recommendedAction = null, string connectionId = null)
         : base(message, innerException)
      {
         ErrorId = errorId;
         ErrorCategory = errorCategory;
         Severity = severity;
         TargetObject = targetObject;
         RecommendedAction = recommendedAction;
         ConnectionId = connectionId;
      }

      public string ErrorId { get; }

      public ErrorCategory ErrorCategory { get; }

      public VimExceptionSeverity Severity { get; set; }

      public object TargetObject { get; }

      public string RecommendedAction { get; }

      public string ConnectionId { get; }

      public ErrorRecord ErrorRecord
      {
         get
         {
            var category = (System.Management.Automation.ErrorCategory)Enum.Parse(
               typeof(System.Management.Automation.ErrorCategory), ErrorCategory.ToString());
            var record = new ErrorRecord(this, ErrorId, category, TargetObject);
            if (RecommendedAction != null)
            {
               record.ErrorDetails = new ErrorDetails(Message) { RecommendedAction = RecommendedAction };
            }
            return record;
         }
      }
   }
}
