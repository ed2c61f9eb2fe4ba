/*
 * Looks up the configured NTP servers of each host in the object list and writes them to the
 * output sink, one array per host. A VimException on one host goes to the error service, and the
 * loop moves on to the next host.
 */
using System.Collections.Generic;
using EvteTo.VimAutomation.Sdk.Types.V1;
using EvteTo.VimAutomation.ViCore.Interop.V1;
using EvteTo.VimAutomation.ViCore.Interop.V1.Inventory;
using EvteTo.VimAutomation.ViCore.Interop.V1.Task;
using EvteTo.VimAutomation.ViCore.Types.V1;
using EvteTo.VimAutomation.ViCore.Util10Ps.BaseCmdlet;
using EvteTo.VimAutomation.Sdk.Util10;
using EvteTo.VimAutomation.Sdk.Types.V1.ErrorHandling;
using EvteTo.VimAutomation.Sdk.Types.V1.ErrorHandling.VimException;
using EvteTo.VimAutomation.Sdk.Interop.V1;
using VIObjectCoreInterop = EvteTo.VimAutomation.ViCore.Interop.V1.VIObjectCoreInterop;

namespace EvteTo.VimAutomation.ViCore.Cmdlets.Commands.Host
{
   public class GetVMHostNtpServerWorker : CmdletWorker
   {
      public GetVMHostNtpServerWorker(ThreadSafeList outputSink, string connectionId, List<VIObjectCoreInterop> moList) :
         base(outputSink, connectionId, moList)
      {
      }

      protected override List<TaskInterop> DoWork(List<VIObjectCoreInterop> moList)
      {
         foreach (VMHostInterop host in moList)
         {
            try
            {
               // The lookup and the write share one try block, so a failure in either drops only
               // this host's output.
               string[] cfgdNtpServers = Client.SystemManagementService.GetVmHostNtpServer(host);
               // Return value to Client
               WriteOutput(cfgdNtpServers, true);
            }
            catch (VimException vim)
            {
               CoreServiceFactory.CoreService.ErrorService.ProcessError(vim);
            }
         }
         // No tasks are started, so null is returned.
         return null;
      }
   }
}
