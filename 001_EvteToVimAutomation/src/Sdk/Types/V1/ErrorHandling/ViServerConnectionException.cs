using System;
using EvteTo.VimAutomation.Sdk.Types.V1.ErrorHandling.VimException;

namespace EvteTo.VimAutomation.Sdk.Types.V1.ErrorHandling
{
   /// <summary>
   /// A server could not be reached, or its connection is closed.
   /// </summary>
   public class ViServerConnectionException : VimException.VimException
   {
      public ViServerConnectionException(string errorId, string message, Exception innerException = null)
         : base(errorId, ErrorCategory.ConnectionError, message, innerException: innerException)
      {
      }
   }
}
