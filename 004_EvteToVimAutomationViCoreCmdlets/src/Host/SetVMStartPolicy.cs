/*
 * Implements a PowerShell cmdlet that changes the start and stop settings of virtual machine start
 * policies. The stop action, stop delay, heartbeat and start delay values, their specified flags
 * and _opName are inherited from VMStartPolicyBaseCmdlet. This class adds the start action, start
 * order and "inherit from host" switches. Validation rejects contradictory combinations first.
 * DoWork then sends each policy and only the explicitly given settings to the VM service, writing
 * back the updated policy.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Management.Automation;
using EvteTo.VimAutomation.ViCore.Cmdlets.Resources;
using EvteTo.VimAutomation.ViCore.Interop.V1;
using EvteTo.VimAutomation.ViCore.Interop.V1.Host.VMStartPolicy;
using EvteTo.VimAutomation.ViCore.Interop.V1.Task;
using EvteTo.VimAutomation.ViCore.Types.V1;
using EvteTo.VimAutomation.ViCore.Types.V1.Host.VMStartPolicy;
using EvteTo.VimAutomation.ViCore.Util10;


namespace EvteTo.VimAutomation.ViCore.Cmdlets.Commands.Host
{
   [OutputType(typeof(VMStartPolicy))]
   [Cmdlet(VerbsCommon.Set, "VMStartPolicy", ConfirmImpact = ConfirmImpact.Medium, SupportsShouldProcess = true)]
   public class SetVMStartPolicy : VMStartPolicyBaseCmdlet
   {
      private VMStartPolicy[] _startPolicy;
      private VmStartAction _startAction;
      /// <summary>
      /// The specified flags let DoWork pass null for settings the user left out, instead of the
      /// enum or int defaults.
      /// </summary>
      private bool _startActionSpecified;
      private Int32 _startOrder;
      private bool _startOrderSpecified;
      private bool _inheritStopActionFromHost;
      private bool _inheritStopDelayFromHost;
      private bool _inheritWaitForHeartbeatFromHost;
      private bool _inheritStartDelayFromHost;
      /// <summary>
      /// This switch is forwarded as is and conflicts with any explicit StartOrder other than -1.
      /// </summary>
      private bool _unspecifiedStartOrder;

      #region Parameters

      /// <summary>
      /// Policies may arrive through the pipeline. Every other parameter applies to each policy
      /// received.
      /// </summary>
      [Parameter(Position = 0,
         Mandatory = true, ValueFromPipeline = true)]
      [ValidateNotNullOrEmpty]
      public VMStartPolicy[] StartPolicy
      {
         get { return _startPolicy; }
         set { _startPolicy = value; }
      }

      [Parameter()]
      public VmStartAction StartAction 
      {
         get { return _startAction; }
         set
         {
            _startAction = value;
            _startActionSpecified = true;
         } 
      }

      [Parameter()]
      [ValidateNotNullOrEmpty]
      public Int32 StartOrder
      {
         get { return _startOrder; }
         // Setting the value marks StartOrder as given, so an explicit 0 is still sent rather than
         // treated as absent.
         set
         {
            _startOrder = value;
            _startOrderSpecified = true;
         }
      }

      [Parameter()]
      public SwitchParameter InheritStopActionFromHost
      {
         get { return _inheritStopActionFromHost; }
         set { _inheritStopActionFromHost = value; }
      }

      [Parameter()]
      public SwitchParameter InheritStopDelayFromHost
      {
         get { return _inheritStopDelayFromHost; }
         set { _inheritStopDelayFromHost = value; }
      }

      [Parameter()]
      public SwitchParameter InheritWaitForHeartbeatFromHost
      {
         get { return _inheritWaitForHeartbeatFromHost; }
         set { _inheritWaitForHeartbeatFromHost = value; }
      }

      [Parameter()]
      public SwitchParameter InheritStartDelayFromHost
      {
         get { return _inheritStartDelayFromHost; }
         set { _inheritStartDelayFromHost = value; }
      }

      [Parameter()]
      public SwitchParameter UnspecifiedStartOrder
      {
         get { return _unspecifiedStartOrder; }
         set { _unspecifiedStartOrder = value; }
      }

      #endregion

      /// <summary>
      /// Each Inherit switch is rejected when the matching explicit value was also given, because
      /// both would set the same field. For example, -StopDelay 30 -InheritStopDelayFromHost throws
      /// an invalid-argument error naming StopDelay.
      /// </summary>
      protected override bool TryValidateParameterListEx_OnProcessRecord()
      {
         if (_stopActionSpecified && (Boolean)InheritStopActionFromHost)
         {
            throw ExceptionHelper.NewInvalidArgument("Core_SetVMStartPolicy_TryValidateParameterList_StopAction", "StopAction");
         }
         if (_stopDelaySpecified && (Boolean)InheritStopDelayFromHost)
         {
            throw ExceptionHelper.NewInvalidArgument("Core_SetVMStartPolicy_TryValidateParameterList_StopDelay", "StopDelay");
         }
         if (_waitForHeartBeatSpecified && (Boolean)InheritWaitForHeartbeatFromHost)
         {
            throw ExceptionHelper.NewInvalidArgument("Core_SetVMStartPolicy_TryValidateParameterList_WaitForHeartBeat", "WaitForHeartBeat");
         }
         if (_startDelaySpecified && (Boolean)InheritStartDelayFromHost)
         {
            throw ExceptionHelper.NewInvalidArgument("Core_SetVMStartPolicy_TryValidateParameterList_StartDelay", "StartDelay");
         }
         // A StartOrder of -1 is exempt from both start-order checks. For example, -StartOrder 3
         // -StartAction none fails, while -StartOrder -1 -StartAction none passes. The check only
         // applies when StartAction was explicitly bound.
         if (_startOrderSpecified && _startOrder != -1 && _startActionSpecified && StartAction == VmStartAction.none)
         {
            throw ExceptionHelper.NewInvalidArgument("Core_SetVMStartPolicy_TryValidateParameterList_StartOrder", "StartOrder");
         }
         if (_startOrderSpecified && _startOrder != -1 && _unspecifiedStartOrder)
         {
            throw ExceptionHelper.NewInvalidArgument("Core_SetVMStartPolicy_TryValidateParameterList_StartOrder_UnspecifiedStartOrderCollision", "UnspecifiedStartOrder");
         }
         return true;
      }

      /// <summary>
      /// _opName fills the first placeholder of the per-policy confirmation message.
      /// </summary>
      public SetVMStartPolicy()
      {
         _opName = Strings.Core_SetVMStartPolicy_Ctor_OperationName;
         // StartOrder, StartDelay and StartAction are named in the skip list handed to the
         // parameter backup helper.
         _parameterBackupHelper.SetPropertySkipList(new string[] { "StartOrder", "StartDelay", "StartAction" });
      }

      protected override void GetMoListFromCmdletParameter(out IList<EvteTo.VimAutomation.Sdk.Interop.V1.VIObjectCoreInterop> moList, out string parameterName, out bool isServerParameterObnOnly)
      {
         parameterName = "StartPolicy";
         // The policies are converted to VMStartPolicyInterop and copied into an array.
         // isServerParameterObnOnly is false, unlike the host-based cmdlets.
         moList = EvteTo.VimAutomation.Sdk.Util10.MoHelper.ConvertToVersion<VMStartPolicyInterop>(_startPolicy).ToArray();
         isServerParameterObnOnly = false;
      }

      protected override List<TaskInterop> DoWork(VIAutomation client, List<VIObjectCoreInterop> moList)
      {
         foreach (VMStartPolicyInterop startPolicy in moList)
         {
            // The confirmation names the operation and the policy's VMId.
            string actionMessage = string.Format(Strings.Core_SetVMStartPolicy_DoWork_ActionMessage, _opName, startPolicy.VMId);
            string actionCaption = Strings.Core_SetVMStartPolicy_DoWork_ActionCaption;
            if (ShouldProcess(actionMessage, actionMessage, actionCaption))
            {
               // Each optional setting becomes null unless its specified flag is set, so the
               // service only changes what was given. The unspecified-order and inherit switches
               // are always passed as plain booleans.
               var vmStartPolicy = client.VmService.SetVmStartPolicy(startPolicy,
                  _startActionSpecified ? (VmStartAction?)_startAction : null,
                  _startOrderSpecified ? (int?)_startOrder : null,
                  _unspecifiedStartOrder,
                  _startDelaySpecified ? (int?)_startDelay : null,
                  _stopActionSpecified ? (VmStopAction?)StopAction : null,
                  _stopDelaySpecified ? (int?)StopDelay : null,
                  _waitForHeartBeatSpecified ? (bool?)WaitForHeartBeat : null,
                  _inheritStopActionFromHost,
                  _inheritStopDelayFromHost,
                  _inheritWaitForHeartbeatFromHost,
                  _inheritStartDelayFromHost);
               // Unlike the host cmdlets, the result is written without enumeration. No
               // VimException handling is done here, so service errors propagate from DoWork.
               WriteObject(vmStartPolicy);
            }
         }
         return new List<TaskInterop>();
      }
   }
}
