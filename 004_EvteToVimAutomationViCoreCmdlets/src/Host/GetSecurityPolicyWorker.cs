/*
 * Fetches the security policy of each switch or port group handed to it for one connection and
 * writes each result as output. The parameter set name it received decides which object type it
 * expects.
 */
using System.Collections.Generic;
using EvteTo.VimAutomation.Sdk.Interop.V1;
using EvteTo.VimAutomation.Sdk.Types.V1.ErrorHandling.VimException;
using EvteTo.VimAutomation.Sdk.Util10;
using EvteTo.VimAutomation.ViCore.Interop.V1;
using EvteTo.VimAutomation.ViCore.Interop.V1.Host.Networking;
using EvteTo.VimAutomation.ViCore.Util10Ps.BaseCmdlet;
using EvteTo.VimAutomation.ViCore.Interop.V1.Task;
using VIObjectCoreInterop = EvteTo.VimAutomation.ViCore.Interop.V1.VIObjectCoreInterop;

namespace EvteTo.VimAutomation.ViCore.Cmdlets.Commands.Host
{
   public class GetSecurityPolicyWorker : CmdletWorker
   {
      private readonly string _parameterSetName;

      public GetSecurityPolicyWorker(
         ThreadSafeList outputSink,
         string connectionId,
         List<VIObjectCoreInterop> moList,
         string parameterSetName) : base(outputSink, connectionId, moList)
      {

         _parameterSetName = parameterSetName;
      }

      protected override List<TaskInterop> DoWork(List<VIObjectCoreInterop> moList)
      {
         // The parameter set name decides the element type. The foreach casts each item to it, so
         // an item of the other type would throw InvalidCastException.
         if (_parameterSetName == GetSecurityPolicy.SwitchParameterSet)
         {
            foreach (VirtualSwitchInterop sw in moList)
            {
               // Each object has its own try block, so a VimException for one switch is reported
               // and the remaining switches are still processed.
               try
               {
                  WriteOutput(sw.Client.VirtualNetworkService.GetSecurityPolicy(sw));
               }
               catch (VimException ex)
               {
                  CoreServiceFactory.CoreService.ErrorService.ProcessError(ex);
               }
            }
         }
         else
         {
            foreach (VirtualPortGroupInterop pg in moList)
            {
               try
               {
                  WriteOutput(pg.Client.VirtualNetworkService.GetSecurityPolicy(pg));
               }
               catch (VimException ex)
               {
                  CoreServiceFactory.CoreService.ErrorService.ProcessError(ex);
               }
            }
         }
         // No tasks are returned, because the policies have already been written as output.
         return null;
      }
   }
}
