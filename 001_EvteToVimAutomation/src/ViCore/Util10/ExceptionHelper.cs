using EvteTo.VimAutomation.Sdk.Types.V1.ErrorHandling.VimException;
using EvteTo.VimAutomation.ViCore.Cmdlets.Commands;
using EvteTo.VimAutomation.ViCore.Types.V1.ErrorHandling;

namespace EvteTo.VimAutomation.ViCore.Util10
{
   public static class ExceptionHelper
   {
      /// <summary>
      /// An invalid-argument error whose text is the resource of the error id, formatted with args; its target is
      /// the name of the parameter or the value given.
      /// </summary>
      public static InvalidArgument NewInvalidArgument(string errorId, object target, params object[] args)
      {
         return (InvalidArgument)Sdk.Util10.ErrorHandling.ExceptionHelper.CreateClientSideException(errorId, ErrorCategory.InvalidArgument, target, null,
            typeof(InvalidArgument), ResourceHelper.ResourceService, null, args);
      }
   }
}
