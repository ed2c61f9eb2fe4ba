/*
 * Defines the Get-SecurityPolicy cmdlet, which reads the security policy of virtual switches or
 * virtual port groups given positionally or through the pipeline. GetMoListFromCmdletParameter
 * hands the base cmdlet the objects of the active parameter set, together with that parameter's
 * name. CreateWorker then builds a GetSecurityPolicyWorker for a connection and passes the
 * parameter set name, which the worker uses to decide how to treat the objects. Worker output goes
 * to the pipeline through WriteOutput.
 */
using System;
using System.Collections.Generic;
using System.Management.Automation;
using EvteTo.VimAutomation.Sdk.Types.V1.ErrorHandling.VimException;
using EvteTo.VimAutomation.Sdk.Interop.V1;
using EvteTo.VimAutomation.Sdk.Util10;
using EvteTo.VimAutomation.ViCore.Interop.V1;
using EvteTo.VimAutomation.ViCore.Interop.V1.Host.Networking;
using EvteTo.VimAutomation.ViCore.Interop.V1.Task;
using EvteTo.VimAutomation.ViCore.Types.V1;
using EvteTo.VimAutomation.ViCore.Types.V1.Host.Networking;
using EvteTo.VimAutomation.ViCore.Util10Ps.BaseCmdlet;
using EvteTo.VimAutomation.Sdk.Util10Ps.BaseCmdlet;
using BaseCmdlet = EvteTo.VimAutomation.ViCore.Util10Ps.BaseCmdlet.BaseCmdlet;
using VIObjectCoreInterop = EvteTo.VimAutomation.ViCore.Interop.V1.VIObjectCoreInterop;
using CmdletWorker = EvteTo.VimAutomation.Sdk.Util10Ps.BaseCmdlet.CmdletWorker;

namespace EvteTo.VimAutomation.ViCore.Cmdlets.Commands.Host
{
   [OutputType(typeof(SecurityPolicy))]
   [Cmdlet(VerbsCommon.Get, "SecurityPolicy", ConfirmImpact = ConfirmImpact.None)]
   public class GetSecurityPolicy : BaseCmdlet, ParallelConnectionExecutor
   {
      // The worker is the actual command class,
      // which contains the logic for the cmdlet.
      #region Private members

      private VirtualSwitch[] _switches;
      private VirtualPortGroup[] _portGroups;
      private VIServer[] _server;

      #endregion

      /// <summary>
      /// This set name is internal because GetSecurityPolicyWorker compares the parameter set name
      /// against it. The port group name stays private and is reached only as the fallback.
      /// </summary>
      internal const string SwitchParameterSet =
         "switch";
      private const string PortGroupParameterSet =
         "portgroup";

      /// <summary>
      /// This parameter's Parameter attribute does not set Mandatory, unlike VirtualPortGroup. Both
      /// are marked mandatory through ViParameter, and null values are rejected.
      /// </summary>
      [Parameter(Position = 0, ValueFromPipeline = true,
          ParameterSetName = SwitchParameterSet)]
      [ObnArgumentTransformation(typeof(VirtualSwitch))]
      [ValidateNotNull()]
      [Alias("Switch")]
      [ViParameter(Mandatory = true)]
      public VirtualSwitch[] VirtualSwitch
      {
         get { return _switches; }
         set { _switches = value; }
      }

      [Parameter(Position = 0, Mandatory = true, ValueFromPipeline = true,
          ParameterSetName = PortGroupParameterSet)]
      [ObnArgumentTransformation(typeof(VirtualPortGroup))]
      [ValidateNotNull()]
      [Alias("PortGroup")]
      [ViParameter(Mandatory = true)]
      public VirtualPortGroup[] VirtualPortGroup
      {
         get { return _portGroups; }
         set { _portGroups = value; }
      }

      /// <summary>
      /// Accepts VIServer instances.
      /// </summary>
      [Parameter]
      [ObnArgumentTransformation(typeof(VIServer), Critical = true)]
      public VIServer[] Server
      {
         get { return _server; }
         set { _server = value; }
      }


      protected override Type[] AffectedObjectTypes
      {
         get { return null; }
      }

      protected override void GetMoListFromCmdletParameter(out System.Collections.Generic.IList<EvteTo.VimAutomation.Sdk.Interop.V1.VIObjectCoreInterop> moList, out string parameterName, out bool isServerParameterObnOnly)
      {
         // Any set other than the switch set is treated as the port group set.
         if (ParameterSetName == SwitchParameterSet)
         {
            // The switches are converted to the SDK interop type the base cmdlet works with. The
            // parameter name is passed along with the list.
            moList = MoHelper.ConvertToVersion<EvteTo.VimAutomation.Sdk.Interop.V1.VIObjectCoreInterop>(_switches);
            parameterName = "VirtualSwitch";
         }
         else
         {
            moList = MoHelper.ConvertToVersion<EvteTo.VimAutomation.Sdk.Interop.V1.VIObjectCoreInterop>(_portGroups);
            parameterName = "VirtualPortGroup";
         }

         // Server is not restricted to object-by-name input for this cmdlet.
         isServerParameterObnOnly = false;
      }

      protected override List<TaskInterop> DoWork(
         VIAutomation client,
         List<VIObjectCoreInterop> moList)
      {
         // Throws on every call. The work runs in GetSecurityPolicyWorker.DoWork, reached through
         // CreateWorker.
         throw new NotImplementedException("The cmdlet logic is implemented in GetSecurityPolicyWorker class");
      }

      public CmdletWorker CreateWorker(ThreadSafeList outputSink, string connectionId, List<EvteTo.VimAutomation.Sdk.Interop.V1.VIObjectCoreInterop> moList)
      {
         // The list is downcast to the ViCore interop type. The parameter set name is passed so
         // the worker knows whether the objects are switches or port groups.
         return new GetSecurityPolicyWorker(outputSink, connectionId, moList.DowncastList<EvteTo.VimAutomation.Sdk.Interop.V1.VIObjectCoreInterop, VIObjectCoreInterop>(), ParameterSetName);
      }

      public void WriteOutput(object obj)
      {
         WriteObject(obj);
      }
   }
}
