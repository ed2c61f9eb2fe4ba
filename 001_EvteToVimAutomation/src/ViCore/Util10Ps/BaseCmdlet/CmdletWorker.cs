/*
 * Adapts the SDK's cmdlet worker to this module's object and task types. The constructor casts the
 * object list down for the base class and looks up the connection's client. The sealed DoWork
 * override casts the lists to and from the types that the abstract DoWork uses, so a null list
 * stays null both ways.
 */
using System.Collections.Generic;
using System.Linq;
using EvteTo.VimAutomation.Sdk.Util10;
using EvteTo.VimAutomation.ViCore.Interop.V1;
using SdkObjectCore = EvteTo.VimAutomation.Sdk.Interop.V1.VIObjectCoreInterop;
using SdkTaskInterop = EvteTo.VimAutomation.Sdk.Interop.V1.Task.TaskInterop;
using TaskInterop = EvteTo.VimAutomation.ViCore.Interop.V1.Task.TaskInterop;

namespace EvteTo.VimAutomation.ViCore.Util10Ps.BaseCmdlet
{
   /// <summary>
   /// A worker on one management server connection; Client is the client of that connection.
   /// </summary>
   public abstract class CmdletWorker : EvteTo.VimAutomation.Sdk.Util10Ps.BaseCmdlet.CmdletWorker
   {
      protected CmdletWorker(ThreadSafeList outputSink, string connectionId, List<VIObjectCoreInterop> moList)
         : base(outputSink, connectionId, moList?.Cast<SdkObjectCore>().ToList())
      {
         Client = ViCoreServiceFactory.ViCoreService.ClientManager.GetClientByConnectionId(connectionId);
      }

      protected VIAutomation Client { get; }

      protected abstract List<TaskInterop> DoWork(List<VIObjectCoreInterop> moList);

      protected sealed override List<SdkTaskInterop> DoWork(List<SdkObjectCore> moList)
      {
         // Cast is lazy, so an item of the wrong type makes it throw only when ToList enumerates
         // the list.
         return DoWork(moList?.Cast<VIObjectCoreInterop>().ToList())?.Cast<SdkTaskInterop>().ToList();
      }
   }
}
