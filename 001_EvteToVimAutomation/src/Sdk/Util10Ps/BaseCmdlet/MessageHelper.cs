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

      public void ThrowNotConnectedError()
      {
         throw new VimException("Core_BaseCmdlet_NotConnectedError", ErrorCategory.ConnectionError,
            Strings.Core_BaseCmdlet_NotConnectedError, VimExceptionSeverity.Terminating);
      }
   }
}
