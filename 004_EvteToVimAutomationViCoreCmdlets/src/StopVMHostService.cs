/*
 * Implements a PowerShell cmdlet that stops services on hosts, with ConfirmImpact set to High so
 * confirmation is requested more readily than for starting. The bound services reach DoWork as
 * interop objects. DoWork asks for confirmation per service, calls the system management service
 * to stop it and writes the returned state. A VimException on one service is reported as a
 * non-terminating error.
 */
using System;
using System.Collections.Generic;
using System.Management.Automation;
using EvteTo.VimAutomation.Sdk.Types.V1.ErrorHandling.VimException;
using EvteTo.VimAutomation.Sdk.Util10;
using EvteTo.VimAutomation.ViCore.Interop.V1;
using EvteTo.VimAutomation.ViCore.Interop.V1.Host.VMStartPolicy;
using EvteTo.VimAutomation.ViCore.Interop.V1.Service;
using EvteTo.VimAutomation.ViCore.Interop.V1.Task;
using EvteTo.VimAutomation.ViCore.Types.V1;
using EvteTo.VimAutomation.ViCore.Util10;
using EvteTo.VimAutomation.ViCore.Util10Ps.BaseCmdlet;
using EvteTo.VimAutomation.ViCore.Interop.V1.Host;
using EvteTo.VimAutomation.ViCore.Types.V1.Host;

namespace EvteTo.VimAutomation.ViCore.Cmdlets.Commands
{
   [Cmdlet(VerbsLifecycle.Stop, "VMHostService", ConfirmImpact = ConfirmImpact.High, SupportsShouldProcess = true)]
   [OutputType(typeof(HostService))]
   public class StopVMHostService : BaseCmdlet
   {
      /// <summary>
      /// Bound services, which may arrive from the pipeline.
      /// </summary>
      private HostService[] _hostService;

      #region Parameters

      [Parameter(Position = 0,
         Mandatory = true, ValueFromPipeline = true)]
      [ValidateNotNullOrEmpty]
      public HostService[] HostService
      {
         get { return _hostService; }
         set { _hostService = value; }
      }
      #endregion

      protected override Type[] AffectedObjectTypes { get { return null; } }
      public StopVMHostService()
      {
         // The operation name is loaded from resources once and used in every confirmation
         // message.
         _opName = ResourceHelper.ResourceService.GetString("Core_StopVMHostService_Ctor_OperationName");
      }

      protected override void GetMoListFromCmdletParameter(out IList<EvteTo.VimAutomation.Sdk.Interop.V1.VIObjectCoreInterop> moList, out string parameterName, out bool isServerParameterObnOnly)
      {
         parameterName = "HostService";
         // isServerParameterObnOnly is false, so server selection follows the service objects
         // rather than a separate name lookup.
         moList = MoHelper.ConvertToVersion<EvteTo.VimAutomation.Sdk.Interop.V1.VIObjectCoreInterop>(_hostService);
         isServerParameterObnOnly = false;
      }

      protected override List<TaskInterop> DoWork(VIAutomation client, List<VIObjectCoreInterop> moList)
      {
         foreach (HostServiceInterop hostServiceInterop in moList)
         {
            // The confirmation text combines the operation name with the service's Label.
            string actionMessage = string.Format(ResourceHelper.ResourceService.GetString("Core_StopVMHostService_DoWork_ActionMessage"), _opName, hostServiceInterop.Label);
            string actionCaption = ResourceHelper.ResourceService.GetString("Core_StopVMHostService_DoWork_ActionCaption");
            if (ShouldProcess(actionMessage, actionMessage, actionCaption))
            {
               try
               {
                  // The updated service object returned by the stop call is written with
                  // enumeration enabled.
                  HostServiceInterop resultHostServiceInterop = client.SystemManagementService.StopVMHostService(hostServiceInterop);
                  WriteObject(resultHostServiceInterop, true);
               }
               catch (VimException exc)
               {
                  // The failure is reported for this service only, and the remaining services are
                  // still processed.
                  _messageHelper.WriteNonTerminatingError(exc);
               }
            }
         }
         // Output is written directly, so the task list is empty.
         return new List<TaskInterop>();
      }
   }
}
