using EvteTo.VimAutomation.Sdk.Impl.V1;
using EvteTo.VimAutomation.Sdk.Types.V1.ErrorHandling.VimException;

namespace EvteTo.VimAutomation.Sdk.Interop.V1
{
   public static class CoreServiceFactory
   {
      public static CoreService CoreService { get; } = new CoreServiceImpl();
   }

   public interface CoreService
   {
      ErrorService ErrorService { get; }
   }

   /// <summary>
   /// Routes errors to the command that is running on the calling thread.
   /// </summary>
   public interface ErrorService
   {
      /// <summary>
      /// Writes the error as non-terminating, or ends the command when its severity is Terminating.
      /// </summary>
      void ProcessError(VimException exception);

      /// <summary>
      /// Writes the error as non-terminating, whatever its severity.
      /// </summary>
      void ProcessErrorEnsureNonTerminating(VimException exception);
   }
}
