using System.Collections;
using System.Collections.Generic;
using EvteTo.VimAutomation.Sdk.Impl.V1;
using EvteTo.VimAutomation.Sdk.Interop.V1;
using EvteTo.VimAutomation.Sdk.Interop.V1.Task;
using EvteTo.VimAutomation.Sdk.Types.V1.ErrorHandling.VimException;
using EvteTo.VimAutomation.Sdk.Util10;

namespace EvteTo.VimAutomation.Sdk.Util10Ps.BaseCmdlet
{
   /// <summary>
   /// The work of a ParallelConnectionExecutor on one connection. It runs off the pipeline thread,
   /// so its output and its non-terminating errors go to the output sink, which the command
   /// writes out.
   /// </summary>
   public abstract class CmdletWorker : IErrorWriter
   {
      private readonly ThreadSafeList _outputSink;
      private readonly List<VIObjectCoreInterop> _moList;

      protected CmdletWorker(ThreadSafeList outputSink, string connectionId, List<VIObjectCoreInterop> moList)
      {
         _outputSink = outputSink;
         _moList = moList;
         ConnectionId = connectionId;
      }

      public string ConnectionId { get; }

      protected abstract List<TaskInterop> DoWork(List<VIObjectCoreInterop> moList);

      /// <summary>
      /// Runs the work with the error service writing to this worker.
      /// </summary>
      public List<TaskInterop> DoWork()
      {
         using (ErrorServiceImpl.Enter(this))
         {
            return DoWork(_moList);
         }
      }

      protected void WriteOutput(object obj, bool enumerateCollection = false)
      {
         if (enumerateCollection && obj is IEnumerable items && !(obj is string))
         {
            foreach (var item in items)
            {
               _outputSink.Add(item);
            }
         }
         else
         {
            _outputSink.Add(obj);
         }
      }

      void IErrorWriter.WriteError(VimException exception)
      {
         _outputSink.Add(new WorkerError(exception));
      }

      void IErrorWriter.ThrowTerminatingError(VimException exception)
      {
         throw exception;
      }

      /// <summary>
      /// A non-terminating error in the output sink.
      /// </summary>
      internal sealed class WorkerError
      {
         internal WorkerError(VimException exception)
         {
            Exception = exception;
         }

         internal VimException Exception { get; }
      }
   }
}
