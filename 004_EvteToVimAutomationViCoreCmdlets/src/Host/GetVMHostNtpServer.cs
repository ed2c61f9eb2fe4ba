/*
 * Defines the Get-VMHostNtpServer cmdlet, which takes hosts by position or pipeline and optional
 * servers, and hands the NTP lookup to GetVMHostNtpServerWorker. The base cmdlet reads the hosts
 * through GetMoListFromCmdletParameter and the connections through ConnectionListFromParameter.
 * CreateWorker then builds a worker from a connection id and its object list, and that worker
 * sends its results back through WriteOutput. The cmdlet's own DoWork only throws, so output can
 * come only from the worker.
 */
using System;
using System.Collections.Generic;
using System.Management.Automation;
using EvteTo.VimAutomation.Sdk.Interop.V1;
using EvteTo.VimAutomation.Sdk.Types.V1;
using EvteTo.VimAutomation.Sdk.Util10;
using EvteTo.VimAutomation.Sdk.Util10Ps.BaseCmdlet;
using EvteTo.VimAutomation.ViCore.Cmdlets.Commands.Framework.DefaultValue;
using EvteTo.VimAutomation.ViCore.Interop.V1;
using EvteTo.VimAutomation.ViCore.Interop.V1.Task;

using EvteTo.VimAutomation.ViCore.Types.V1;
using EvteTo.VimAutomation.ViCore.Types.V1.Inventory;
using EvteTo.VimAutomation.ViCore.Util10;
using EvteTo.VimAutomation.ViCore.Util10Ps.BaseCmdlet;
using BaseCmdlet = EvteTo.VimAutomation.ViCore.Util10Ps.BaseCmdlet.BaseCmdlet;
using EvteTo.VimAutomation.ViCore.Util10Ps.Provider;
using VIObjectCoreInterop = EvteTo.VimAutomation.Sdk.Interop.V1.VIObjectCoreInterop;
using CmdletWorker = EvteTo.VimAutomation.Sdk.Util10Ps.BaseCmdlet.CmdletWorker;

namespace EvteTo.VimAutomation.ViCore.Cmdlets.Commands.Host
{
   [Cmdlet(VerbsCommon.Get, "VMHostNtpServer", ConfirmImpact = ConfirmImpact.None)]
   [OutputType(typeof(string))]
   public class GetVMHostNtpServer : BaseCmdlet, ParallelConnectionExecutor
   {
      #region cmdletParameters

      /// <summary>
      /// VMHost Object for which configured NTP date and time are retrieved.
      /// </summary>
      [VmHostContextParameter]
      [ViParameter(Mandatory = true)]
      [ObnArgumentTransformation(typeof(VMHost))]
      [ProviderContext]
      [Parameter(Position = 0, ValueFromPipeline = true)]
      [Alias("Host")]
      [ValidateNotNullOrEmpty]
      public VMHost[] VMHost
      {
         get { return _vmHost; }
         set { _vmHost = value; }
      }

      [ObnArgumentTransformation(typeof(VIServer), Critical = true)]
      [Parameter]
      public VIServer[] Server
      {
         get { return _server; }
         set { _server = value; }
      }

      #endregion

      /// <summary>
      /// Connections come only from the Server parameter, so _server is passed on as it is and is
      /// still null when Server was not bound.
      /// </summary>
      public override List<VIConnection> ConnectionListFromParameter {
         get { return GetConnectionListFromParameter(this._server); }
      }

      protected override Type[] AffectedObjectTypes { get { return null; } }

      protected override void GetMoListFromCmdletParameter(out IList<VIObjectCoreInterop> moList, out string parameterName, out bool isServerParameterObnOnly)
      {
         // The hosts are reported under the VMHost parameter name and converted to the SDK core
         // interop type the base cmdlet expects.
         parameterName = "VMHost";
         moList = MoHelper.ConvertToVersion<VIObjectCoreInterop>(_vmHost);
         isServerParameterObnOnly = false;
      }

      protected override List<TaskInterop> DoWork(VIAutomation client, List<EvteTo.VimAutomation.ViCore.Interop.V1.VIObjectCoreInterop> moList)
      {
         // Any direct call fails here, because the host lookup runs only in the worker returned by
         // CreateWorker.
         throw new NotImplementedException("The cmdlet logic is implemented in GetVMHostNtpServerWorker class");
      }

      // cmdlet worker
      public CmdletWorker CreateWorker(ThreadSafeList outputSink, string connectionId, List<VIObjectCoreInterop> moList)
      {
         // The worker's constructor takes the ViCore VIObjectCoreInterop type, so the SDK-level
         // list is downcast before it is passed in.
         return new GetVMHostNtpServerWorker(outputSink, connectionId, moList.DowncastList<VIObjectCoreInterop, EvteTo.VimAutomation.ViCore.Interop.V1.VIObjectCoreInterop>());
      }

      public void WriteOutput(object obj)
      {
         // Workers write their results through this method, so everything they output reaches the
         // pipeline via WriteObject.
         WriteObject(obj);
      }
		
		#region private members

		/// <summary>
		/// VMHost starts with a default array rather than null; ValidateNotNullOrEmpty checks only
		/// values that are actually bound.
		/// </summary>
		private VMHost[] _vmHost = DefaultVmHostValue.ArrayInstance;
      private VIServer[] _server;

      #endregion
   }
}
