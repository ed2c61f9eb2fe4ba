using EvteTo.VimAutomation.Sdk.Types.V1.ErrorHandling.VimException;
using EvteTo.VimAutomation.ViCore.Cmdlets.Resources;
using EvteTo.VimAutomation.ViCore.Types.V1.ErrorHandling;

namespace EvteTo.VimAutomation.ViCore.Util10
{
   public static class ExceptionHelper
   {
      /// <summary>
      /// An invalid-argument error whose text is the resource of the error id, formatted with args.
      /// </summary>
      public static InvalidArgument NewInvalidArgument(string errorId, string parameterName, params object[] args)
      {
         string message = string.Format(Strings.ResourceManager.GetString(errorId) ?? errorId, args ?? new object[0]);
         return new InvalidArgument(errorId, ErrorCategory.InvalidArgument, message, VimExceptionSeverity.Error, parameterName);
      }
   }
}
