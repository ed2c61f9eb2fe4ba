using System.Collections.Generic;
using EvteTo.VimAutomation.Sdk.Interop.V1;
using EvteTo.VimAutomation.Sdk.Util10;

namespace EvteTo.VimAutomation.Sdk.Util10Ps.BaseCmdlet
{
   /// <summary>
   /// A command whose work runs on one worker per connection, all at once; the base writes what
   /// the workers put into the output sink through WriteOutput.
   /// </summary>
   public interface ParallelConnectionExecutor
   {
      CmdletWorker CreateWorker(ThreadSafeList outputSink, string connectionId, List<VIObjectCoreInterop> moList);

      void WriteOutput(object obj);
   }
}
