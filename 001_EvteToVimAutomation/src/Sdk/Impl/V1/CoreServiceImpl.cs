using System;
using System.Collections.Generic;
using EvteTo.VimAutomation.Sdk.Interop.V1;
using EvteTo.VimAutomation.Sdk.Types.V1.ErrorHandling.VimException;
using EvteTo.VimAutomation.Sdk.Util10.ErrorHandling;

namespace EvteTo.VimAutomation.Sdk.Impl.V1
{
   internal class CoreServiceImpl : CoreService
   {
      public ErrorService ErrorService { get; } = new ErrorServiceImpl();
   }

   /// <summary>
   /// Where the errors of the running command go: the command itself on its pipeline thread, or a
   /// worker that hands them to the pipeline thread.
   /// </summary>
   internal interface IErrorWriter
   {
      void WriteError(VimException exception);

      void ThrowTerminatingError(VimException exception);
   }

   internal class ErrorServiceImpl : ErrorService
   {
      // A stack per thread: a command running inside another one's pipeline step reports to
      // itself until it returns.
      [ThreadStatic]
      private static Stack<IErrorWriter> _writers;

      internal static IDisposable Enter(IErrorWriter writer)
      {
         (_writers ??= new Stack<IErrorWriter>()).Push(writer);
         return new Leave();
      }

      /// <summary>
      /// The callback of an open ErrorCallbackScope decides first.
      /// </summary>
      public void ProcessError(VimException exception)
      {
         if (ErrorCallbackScope.Handle(exception))
         {
            return;
         }
         var writer = Current(exception);
         if (exception.Severity == VimExceptionSeverity.Terminating)
         {
            writer.ThrowTerminatingError(exception);
         }
         else
         {
            writer.WriteError(exception);
         }
      }

      public void ProcessErrorEnsureNonTerminating(VimException exception)
      {
         Current(exception).WriteError(exception);
      }

      private static IErrorWriter Current(VimException exception)
      {
         if (_writers == null || _writers.Count == 0)
         {
            // Outside any command there is nowhere to write to, so the caller gets the error.
            throw exception;
         }
         return _writers.Peek();
      }

      private sealed class Leave : IDisposable
      {
         public void Dispose()
         {
            _writers.Pop();
         }
      }
   }
}
