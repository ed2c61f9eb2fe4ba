using EvteTo.VimAutomation.Sdk.Types.V1.ErrorHandling.VimException;
using EvteTo.VimAutomation.ViCore.Cmdlets.Resources;

namespace EvteTo.VimAutomation.Sdk.Util10Ps.BaseCmdlet
{
   /// <summary>
   /// Writes the module's errors through the command it belongs to.
   /// </summary>
   public class MessageHelper
   {
      private readonly System.Management.Automation.Cmdlet _cmdlet;

      public MessageHelper(System.Management.Automation.Cmdlet cmdlet)
      {
         _cmdlet = cmdlet;
      }

      public void WriteNonTerminatingError(VimException exception)
      {
         _cmdlet.WriteError(exception.ErrorRecord);
      }

      /// <summary>
      /// Writes an error of the module that carries the exception and the connection it came from.
      /// </summary>
      public void WriteNonTerminatingError(System.Exception exception, string connectionId)
      {
         WriteNonTerminatingError(new VimException(exception.GetType().Name, ErrorCategory.NotSpecified, exception.Message,
            innerException: exception, connectionId: connectionId));
      }

      /// <summary>
      /// Writes the message, if any, to the debug stream.
      /// </summary>
      public void LogDebug(string message)
      {
         if (message != null)
         {
            _cmdlet.WriteDebug(message);
         }
      }

      public void ThrowTerminatingError(VimException exception)
      {
         _cmdlet.ThrowTerminatingError(exception.ErrorRecord);
      }

      /// <summary>
      /// Ends the command with an error of the module that carries the exception and the connection it
      /// came from.
      /// </summary>
      public void ThrowTerminatingError(System.Exception exception, string connectionId)
      {
         ThrowTerminatingError(new VimException(exception.GetType().Name, ErrorCategory.NotSpecified, exception.Message,
            VimExceptionSeverity.Terminating, innerException: exception, connectionId: connectionId));
      }

      public void ThrowNotConnectedError()
      {
         throw new VimException("Core_BaseCmdlet_NotConnectedError", ErrorCategory.ConnectionError,
            Strings.Core_BaseCmdlet_NotConnectedError, VimExceptionSeverity.Terminating);
      }
   }
}
