/*
 * Implements a PowerShell cmdlet that points each given host at one or more syslog endpoints. The
 * base cmdlet obtains the hosts from GetMoListFromCmdletParameter, checks the bound arguments
 * through TryValidateParameterListEx_OnProcessRecord and passes the resolved hosts to DoWork.
 * DoWork builds the final endpoint array with GetSysLogServer, which merges the obsolete port
 * parameter into a single portless endpoint, then asks for confirmation and writes the result per
 * host. The two "specified" flags are set only by property setters, so validation can tell an
 * omitted argument from a bound null.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Management.Automation;
using EvteTo.VimAutomation.Sdk.Types.V1.ErrorHandling.VimException;
using DefaultValue = EvteTo.VimAutomation.ViCore.Cmdlets.Commands.Framework.DefaultValue;
using EvteTo.VimAutomation.Sdk.Util10;
using EvteTo.VimAutomation.ViCore.Cmdlets.Commands.Framework;
using EvteTo.VimAutomation.ViCore.Cmdlets.Resources;
using EvteTo.VimAutomation.ViCore.Interop.V1;
using EvteTo.VimAutomation.ViCore.Interop.V1.Inventory;
using EvteTo.VimAutomation.ViCore.Interop.V1.Task;
using EvteTo.VimAutomation.ViCore.Types.V1;
using EvteTo.VimAutomation.ViCore.Types.V1.Inventory;
using EvteTo.VimAutomation.ViCore.Util10Ps.BaseCmdlet;
using EvteTo.VimAutomation.ViCore.Util10Ps.Provider;

namespace EvteTo.VimAutomation.ViCore.Cmdlets.Commands.Host
{
   [Cmdlet(VerbsCommon.Set, "VMHostSysLogServer",
      SupportsShouldProcess = true,
      ConfirmImpact = ConfirmImpact.Medium)]
   [OutputType(typeof(NamedIPEndPoint))]
   public class SetVMHostSysLogServer : BaseCmdlet
   {
      /// <summary>
      /// Endpoints as bound. This can be null when an explicit null was passed, a case that
      /// _sysLogServerSpecified separates from the parameter being left out.
      /// </summary>
      private NamedIPEndPoint[] _sysLogServers;
      private int _sysLogServerPort;
      private bool _sysLogServerPortSpecified;
      private bool _sysLogServerSpecified;
      private VIServer[] _server;

      public SetVMHostSysLogServer()
      {
         // SysLogServerPort is named in the skip list handed to the parameter backup helper, and
         // its binding is tracked separately through _sysLogServerPortSpecified.
         _parameterBackupHelper.SetPropertySkipList(new string[] { "SysLogServerPort" });
      }

      #region Parameters

      [Parameter(Position = 0, ValueFromPipeline = true)]
      [NamedIPEndPointTransformation]
      public NamedIPEndPoint[] SysLogServer
      {
         get { return _sysLogServers; }
         // The flag is set even when the bound value is null, so validation only rejects a
         // SysLogServer that was never bound.
         set
         {
            _sysLogServers = value;
            _sysLogServerSpecified = true;
         }
      }


      [EvteTo.VimAutomation.Sdk.Util10Ps.BaseCmdlet.ViParameter(Mandatory = true)]
      [Parameter(Position = 1, ValueFromPipeline = true)]
      [EvteTo.VimAutomation.Sdk.Util10Ps.BaseCmdlet.ObnArgumentTransformation(typeof(VMHost))]
      [ValidateNotNullOrEmpty]
      [VmHostContextParameter]
      [ProviderContext]
      [Alias("Host")]
      public VMHost[] VMHost
      {
         get { return _vmHost; }
         set { _vmHost = value; }
      }
      /// <summary>
      /// Hosts used when VMHost is not bound come from
      /// DefaultValue.DefaultVmHostValue.ArrayInstance.
      /// </summary>
      private VMHost[] _vmHost = DefaultValue.DefaultVmHostValue.ArrayInstance;

      [Parameter(ValueFromPipeline = false)]
      [ValidateRange(1, 65535)]
      [ValidateNotNullOrEmpty]
      [Obsolete("Specify the port through the SyslogServer parameter instead.")]
      public int SysLogServerPort
      {
         get { return _sysLogServerPort; }
         // Binding the parameter with any value marks the port as given and registers the obsolete
         // warning.
         set
         {
            _sysLogServerPort = value;
            _sysLogServerPortSpecified = true;            
            RegisterObsoleteWarning(Strings.Core_SetVMHostSysLogServer_SysLogServerPortObsolete, true);
         }
      }

      [Parameter]
      [EvteTo.VimAutomation.Sdk.Util10Ps.BaseCmdlet.ObnArgumentTransformation(typeof(VIServer), Critical = true)]
      [ValidateNotNullOrEmpty]
      public VIServer[] Server
      {
         get { return _server; }
         set { _server = value; }
      }

      #endregion

      /// <summary>
      /// The hosts are converted to interop objects and reported under the parameter name "VMHost".
      /// isServerParameterObnOnly is set to true.
      /// </summary>
      protected override void GetMoListFromCmdletParameter(out IList<EvteTo.VimAutomation.Sdk.Interop.V1.VIObjectCoreInterop> moList, out string parameterName, out bool isServerParameterObnOnly)
      {
         moList = MoHelper.ConvertToVersion<EvteTo.VimAutomation.Sdk.Interop.V1.VIObjectCoreInterop>(_vmHost);
         parameterName = "VMHost";
         isServerParameterObnOnly = true;
      }

      protected override Type[] AffectedObjectTypes { get { return null; } }
      
      /// <summary>
      /// Example: one server "loghost" plus -SysLogServerPort 514 passes. Two servers plus the port
      /// fail. "loghost" already carrying a port plus the port fails as specified twice. A bound
      /// null server list plus the port fails.
      /// </summary>
      protected override bool TryValidateParameterListEx_OnProcessRecord()
      {
         if (!_sysLogServerSpecified)
         {
            throw new ParameterBindingException(Strings.Core_SetVMHostSysLogServer_TryValidateParameterList_UnspecifiedSysLogServer);
         }
         if (_sysLogServers != null)
         {
            if (_sysLogServers.Length > 1 && _sysLogServerPortSpecified)
            {
               throw new ParameterBindingException(Strings.Core_SetVMHostSysLogServer_TryValidateParameterList_MultipleSysLogServersAndPortSpecified);
            }
            foreach (NamedIPEndPoint endpoint in _sysLogServers)
            {
               // An endpoint with a null or empty host is rejected with the same message as a
               // missing SysLogServer.
               if (string.IsNullOrEmpty(endpoint.Host))
               {
                  throw new ParameterBindingException(Strings.Core_SetVMHostSysLogServer_TryValidateParameterList_UnspecifiedSysLogServer);
               }
               if (_sysLogServerPortSpecified)
               {
                  if (endpoint.Port != null)
                  {
                     throw new ParameterBindingException(Strings.Core_SetVMHostSysLogServer_TryValidateParameterList_PortSpecifiedTwice);
                  }
               }
            }
         }
         else if (_sysLogServerPortSpecified)
         {
            throw new ParameterBindingException(Strings.Core_SetVMHostSysLogServer_TryValidateParameterList_PortMustNotBeSpecified);
         }
         return true;
      }

      protected override List<TaskInterop> DoWork(VIAutomation client, List<VIObjectCoreInterop> moList)
      {
         string actionCaption = Strings.Core_SetVMHostSysLogServer_DoWork_ActionCaption;
         foreach (VMHostInterop host in moList)
         {
            string sysLogServer = string.Empty;
            // Recomputed for every host from the same fields, so each host receives an equivalent
            // array.
            NamedIPEndPoint[] endPoints = GetSysLogServer();
            if (_sysLogServers != null)
            {
               // Endpoints are joined with commas from their ToString forms for the confirmation
               // text. The text stays empty when the bound list is null, and null endpoints are
               // then passed on.
               sysLogServer = string.Join(",", Array.ConvertAll(endPoints, input => input.ToString()));
            }
            string actionMessage = string.Format(Strings.Core_SetVMHostSysLogServer_DoWork_ActionMessage, host.Name, sysLogServer);
            if (ShouldProcess(actionMessage, actionMessage, actionCaption))
            {
               try
               {
                  // Passing true makes WriteObject enumerate a returned collection into separate
                  // pipeline objects. A VimException only becomes a non-terminating error, so the
                  // remaining hosts are still processed.
                  WriteObject(client.SystemManagementService.SetVmHostSysLogServerEx(host, endPoints), true);
               }
               catch (VimException exc)
               {
                  _messageHelper.WriteNonTerminatingError(exc);
               }
            }
         }
         // Results are written directly, so no tasks are handed back to the base cmdlet.
         return new List<TaskInterop>();
      }

      /// <summary>
      /// Helper function that returns the sys log servers specified by the user. 
      /// Handles the special case when there is only one server endpoint and there is an extra legacy parameter specifying the port.
      /// </summary>
      /// <returns>The endpoints to use when configuring syslog</returns>
      private NamedIPEndPoint[] GetSysLogServer()
      {
         // A null bound list stays null. Otherwise a shallow copy is made so that replacing
         // element zero never alters the bound array, which is reused for every host. Example: a
         // single "loghost" without a port plus -SysLogServerPort 514 becomes loghost with port
         // 514. Without the port parameter it is rebuilt with a null port. Lists of two or more
         // are copied unchanged.
         NamedIPEndPoint[] endPoints = null;
         if (_sysLogServers != null)
         {
            endPoints = (NamedIPEndPoint[])_sysLogServers.Clone();
            if (_sysLogServers != null && _sysLogServers.Length == 1)
            {
               if ((_sysLogServers[0].Port == null))
               {
                  if (_sysLogServerPortSpecified)
                  {
                     endPoints[0] = new NamedIPEndPoint(_sysLogServers[0].Host, _sysLogServerPort);
                  }
                  else
                  {
                     endPoints[0] = new NamedIPEndPoint(_sysLogServers[0].Host, null);
                  }
               }
            }
         }
         return endPoints;
      }
   }
}
