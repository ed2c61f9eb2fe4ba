using EvteTo.VimAutomation.Sdk.Types.V1.ErrorHandling.VimException;

namespace EvteTo.VimAutomation.Sdk.Interop.V1.ErrorHandling
{
   /// <summary>
   /// Decides what becomes of an error that the error service is given: true when it dealt with it.
   /// </summary>
   public delegate bool ErrorHandler(VimException error);
}
