/*
 * Implements a PowerShell cmdlet that reconfigures virtual network adapters in one of three
 * parameter sets. The Default set changes the MAC address, network name, connection flags,
 * wake-on-LAN and adapter type. The ConnectToPortByKey set connects an adapter to a distributed
 * switch port given by key. The ConnectToPortgroup set attaches adapters to a port group.
 * TryValidateParameterListEx_OnProcessRecord rejects conflicting combinations before DoWork runs.
 * DoWork gets the adapters that GetMoListFromCmdletParameter converted from the NetworkAdapter
 * argument, asks ShouldProcess for each one, and collects the tasks returned by the service or
 * port group.
 */
using System;
using System.Collections.Generic;
using System.Management.Automation;
using System.Text;
using EvteTo.VimAutomation.ViCore.Interop.V1.Host.Networking;
using EvteTo.VimAutomation.ViCore.Interop.V1.Service;
using EvteTo.VimAutomation.ViCore.Interop.V1.VirtualDevice;
using EvteTo.VimAutomation.Sdk.Interop.V1;
using EvteTo.VimAutomation.Sdk.Util10;
using EvteTo.VimAutomation.Sdk.Util10.ErrorHandling;
using EvteTo.VimAutomation.Sdk.Types.V1.ErrorHandling.VimException;
using EvteTo.VimAutomation.Sdk.Util10Ps;
using EvteTo.VimAutomation.Sdk.Util10Ps.BaseCmdlet;
using EvteTo.VimAutomation.ViCore.Cmdlets.Commands.Base;
using ViCoreInterop = EvteTo.VimAutomation.ViCore.Interop.V1;
using ViCoreTypes = EvteTo.VimAutomation.ViCore.Types.V1;
using SharedParameterHelper = EvteTo.VimAutomation.ViCore.Util10.SharedParameterHelper;
using CommonUtil = EvteTo.VimAutomation.Sdk.Util10.CommonUtil;

namespace EvteTo.VimAutomation.ViCore.Cmdlets.Commands.VirtualDevice
{
   /// <summary>
   /// Because ConfirmImpact is High, PowerShell prompts under the default $ConfirmPreference, and
   /// every adapter passes through ShouldProcess in DoWork before it is changed.
   /// </summary>
   [Cmdlet(VerbsCommon.Set, "NetworkAdapter", DefaultParameterSetName = DefaultParamSet, ConfirmImpact = ConfirmImpact.High, SupportsShouldProcess = true)]
   [OutputType(typeof(ViCoreTypes.VirtualDevice.NetworkAdapter))]
   public class SetNetworkAdapter : VirtualDeviceSetter
   {

      #region parameters

      /// <summary>
      /// These set names are also matched by the switch statements in DoWork, so renaming one means
      /// changing both places.
      /// </summary>
      private const string DefaultParamSet = "Default";
      private const string ConnectToPortByKeyParamSet = "ConnectToPortByKey";
      private const string ConnectToPortgroupParamSet = "ConnectToPortgroup";

      private ViCoreTypes.VirtualDevice.NetworkAdapter[] _networkAdapter;
      private string _macAddress;
      private string _networkName;
      private bool _startConnected;
      /// <summary>
      /// Each Specified flag is raised only by its property setter. This lets DoWork tell an
      /// explicit -StartConnected:$false apart from an omitted parameter, and send null for the
      /// omitted one.
      /// </summary>
      private bool _startConnectedSpecified;
      private bool _connected;
      private bool _connectedSpecified;
      private bool _wakeOnLan;
      private bool _wakeOnLanSpecified;
      private ViCoreTypes.VirtualDevice.VirtualNetworkAdapterType _type;
      private bool _typeSpecified;
      private string _portKey;
      private ViCoreTypes.Host.Networking.DistributedSwitch _distributedSwitch;
      private ViCoreTypes.VIServer[] _server;

      [ValidateNotNull]
      [Parameter(Mandatory = true, ValueFromPipeline = true, Position = 0)]
      public ViCoreTypes.VirtualDevice.NetworkAdapter[] NetworkAdapter
      {
         get { return _networkAdapter; }
         set
         {
            _networkAdapter = value;
         }
      }

      /// <summary>
      /// MacAddress belongs to both the Default and port-key sets, so a port-key connection can
      /// also change the MAC.
      /// </summary>
      [Parameter(ParameterSetName = DefaultParamSet)]
      [ValidateNotNull]
      [Parameter(ParameterSetName = ConnectToPortByKeyParamSet)]
      public string MacAddress
      {
         get { return _macAddress; }
         set { _macAddress = value; }
      }

      [ValidateNotNull]
      [Parameter(ParameterSetName = DefaultParamSet)]
      public string NetworkName
      {
         get { return _networkName; }
         set { _networkName = value; }
      }

      [Parameter(ParameterSetName = ConnectToPortByKeyParamSet)]
      [Parameter(ParameterSetName = DefaultParamSet)]
      public bool StartConnected
      {
         get { return _startConnected; }
         set
         {
            _startConnected = value;
            _startConnectedSpecified = true;
         }
      }

      [Parameter(ParameterSetName = ConnectToPortByKeyParamSet)]
      [Parameter(ParameterSetName = DefaultParamSet)]
      public bool Connected
      {
         get { return _connected; }
         set
         {
            _connected = value;
            _connectedSpecified = true;
         }
      }

      [Parameter(ParameterSetName = ConnectToPortByKeyParamSet)]
      [Parameter(ParameterSetName = DefaultParamSet)]
      public bool WakeOnLan
      {
         get { return _wakeOnLan; }
         set
         {
            _wakeOnLan = value;
            _wakeOnLanSpecified = true;
         }
      }

      [Parameter(ParameterSetName = ConnectToPortByKeyParamSet)]
      [Parameter(ParameterSetName = DefaultParamSet)]
      public ViCoreTypes.VirtualDevice.VirtualNetworkAdapterType Type
      {
         get { return _type; }
         set
         {
            _type = value;
            _typeSpecified = true;
         }
      }

      /// <summary>
      /// The value is kept in _portKey, the name used by validation and by the service call, and
      /// PortKey is accepted as an alias.
      /// </summary>
      [ValidateNotNull]
      [Parameter(ParameterSetName = ConnectToPortByKeyParamSet, Mandatory = true)]
      [Alias("PortKey")]
      public string PortId
      {
         get { return _portKey; }
         set { _portKey = value; }
      }

      /// <summary>
      /// DistributedSwitch is mandatory only in the port-key set; in the Default set it stays null
      /// and is passed to the service converted from null.
      /// </summary>
      [ValidateNotNull]
      [Parameter(ParameterSetName = ConnectToPortByKeyParamSet, Mandatory = true)]
      [ViParameter(ParameterSetName = ConnectToPortByKeyParamSet, Mandatory = true)]
      [ObnArgumentTransformation(typeof(ViCoreTypes.Host.Networking.DistributedSwitch))]
      public ViCoreTypes.Host.Networking.DistributedSwitch DistributedSwitch
      {
         get { return _distributedSwitch; }
         set { _distributedSwitch = value; }
      }

      /// <summary>
      /// Portgroup accepts either a standard or a distributed port group, per the transformation
      /// types, and is used only in the ConnectToPortgroup branch of DoWork.
      /// </summary>
      [Parameter(ParameterSetName = ConnectToPortgroupParamSet, Mandatory = true)]
      [ValidateNotNull]
      [ViParameter(ParameterSetName = ConnectToPortgroupParamSet, Mandatory = true)]
      [ObnArgumentTransformation(typeof(ViCoreTypes.Host.Networking.VirtualPortGroup), typeof(ViCoreTypes.Host.Networking.DistributedPortGroup))]
      public ViCoreTypes.Host.Networking.VirtualPortGroupBase Portgroup { get; set; }

      [Parameter]
      public SwitchParameter RunAsync { get; set; }

      /// <summary>
      /// The same value is passed as the last argument to SetVirtualNetworkAdapter for each
      /// adapter.
      /// </summary>
      protected override bool ShouldRunAsync
      {
         get { return RunAsync; }
      }

      [Parameter]
      [ObnArgumentTransformation(typeof(ViCoreTypes.VIServer), Critical = true)]
      public ViCoreTypes.VIServer[] Server
      {
         get { return _server; }
         set { _server = value; }
      }

      #endregion
      
      public SetNetworkAdapter()
      {
         // The four properties put on the skip list are exactly the ones whose setters also raise
         // a Specified flag.
         _parameterBackupHelper.SetPropertySkipList("StartConnected", "Connected", "WakeOnLan", "Type");
      }

      /// <summary>
      /// Runs the per-record parameter checks. For example, NetworkName "VM Network" together with
      /// PortId "12" throws. A DistributedSwitch with an empty PortId returns true early. A PortId
      /// without a DistributedSwitch throws.
      /// </summary>
      protected override bool TryValidateParameterListEx_OnProcessRecord()
      {
         // Only null skips the MAC check; an empty string is still handed to the helper.
         if(_macAddress != null)
         {
            SharedParameterHelper.TryValidateStaticMacAddress(_macAddress);            
         }

         if (! string.IsNullOrEmpty(_networkName))
         {
            if (! string.IsNullOrEmpty(_portKey) || _distributedSwitch != null)
            {
               throw new ParameterBindingException(Resources.Strings.Core_SetNetworkAdapter_TryValidateParameterList_PortAndNetworkNameSpecified);
            }
         }

         // A switch with no port key is accepted at once, skipping the port-without-switch check
         // below.
         if (string.IsNullOrEmpty(_portKey) && _distributedSwitch != null)
         {
            return true;
         }

         if(! string.IsNullOrEmpty(_portKey) && _distributedSwitch == null)
         {
            throw new ParameterBindingException(Resources.Strings.Core_SetNetworkAdapter_TryValidateParameterList_PortSwitchNotSpecified);
         }

         return true;
      }

      /// <summary>
      /// The adapters are converted to interop objects for DoWork. The server parameter is marked
      /// as not OBN-only.
      /// </summary>
      protected override void GetMoListFromCmdletParameter(out IList<VIObjectCoreInterop> moList, out string parameterName, out bool isServerParameterObnOnly)
      {
         moList = MoHelper.ConvertToVersion<VIObjectCoreInterop>(NetworkAdapter);
         parameterName = nameof(NetworkAdapter);
         isServerParameterObnOnly = false;
      }

      public override List<EvteTo.VimAutomation.Sdk.Types.V1.VIConnection> ConnectionListFromParameter
      {
         get
         {
            return GetConnectionListFromParameter(Server);
         }
      }

      /// <summary>
      /// Changes to an adapter are reported against the virtual machine that owns it, not against
      /// the adapter type.
      /// </summary>
      protected override System.Type[] AffectedObjectTypes
      {
         get
         {
            return new System.Type[] { typeof(ViCoreTypes.Inventory.VirtualMachine) };
         }
      }

      protected override List<ViCoreInterop.Task.TaskInterop> DoWork(ViCoreInterop.VIAutomation client, List<ViCoreInterop.VIObjectCoreInterop> moList)
      {
         var tasks = new List<ViCoreInterop.Task.TaskInterop>();
         // moList goes through NullToDefault before each entry is downcast to a network adapter
         // interop object.
         var networkAdapterList = CommonUtil.DowncastList<ViCoreInterop.VIObjectCoreInterop, ViCoreInterop.VirtualDevice.NetworkAdapterInterop>(CommonUtil.NullToDefault(moList));

         string action;
         // The action text is built once, before the loop, and reused in every ShouldProcess
         // prompt.
         switch (ParameterSetName)
         {
            case DefaultParamSet:
            case ConnectToPortByKeyParamSet:
               // The message lists only the parameters actually passed, e.g. "MacAddress:
               // 00:50:56:00:00:01, Connected: True".
               action = string.Format(ResourceHelper.ResourceService.GetString("Core_SetNetworkAdapter_DoWork_ActionMessage"), JoinPassedParameters(", "));
               break;
            case ConnectToPortgroupParamSet:
               action = Resources.Strings.Core_SetNetworkAdapter_DoWork_ActionMessage_AttachNetworkAdapter;
               break;
            default:
               action = string.Empty;
               break;
         }

         foreach (var networkAdapter in networkAdapterList)
         {
            // An adapter the user declines is skipped, and no task is added for it.
            if (!ShouldProcess(networkAdapter.Name, action)) continue;

            switch (ParameterSetName)
            {
               case DefaultParamSet:
               case ConnectToPortByKeyParamSet:
                  try
                  {
                     // Unset flags and type become null through the Specified checks, so only
                     // values the user passed are given to the service.
                     tasks.Add(client.VirtualDeviceService.SetVirtualNetworkAdapter(networkAdapter, _macAddress, MoHelper.ConvertToVersion<ViCoreInterop.Host.Networking.DistributedSwitchInterop>(_distributedSwitch), _networkName, _portKey, _startConnectedSpecified ? (bool?)_startConnected : null, _connectedSpecified ? (bool?)_connected : null, _wakeOnLanSpecified ? (bool?)_wakeOnLan : null, _typeSpecified ? (ViCoreTypes.VirtualDevice.VirtualNetworkAdapterType?)_type : null, ShouldRunAsync));
                  }
                  catch (VimException vex)
                  {
                     // A VimException whose target is the requested network name ends the whole
                     // command as a terminating error. Any other VimException is written for this
                     // adapter only, and the loop goes on.
                     if (vex.TargetObject != null && vex.TargetObject.ToString() == _networkName)
                     {
                        throw ExceptionHelper.MakeDistributedTerminatingError(vex);
                     }
                     _messageHelper.WriteNonTerminatingError(vex);
                  }
                  catch (Exception ex)
                  {
                     // Non-Vim failures are written as non-terminating errors tagged with the
                     // client's connection id, so the remaining adapters are still processed.
                     MessageHelper.WriteNonTerminatingError(ex, client.ConnectionId);
                  }
                  break;
               case ConnectToPortgroupParamSet:
                  // The port group is converted and checked inside the loop, once per adapter. The
                  // connection is verified and the group must belong to the same client before any
                  // attach is tried.
                  var pg = MoHelper.ConvertToVersion<VirtualPortGroupBaseInterop>(Portgroup);
                  client.ConnectivityService.TryVerifyIsConnected();
                  SharedParameterHelper.AssertSameClient(pg, pg.Name, client);
                  try
                  {
                     tasks.Add(pg.AttachNetworkAdapter(networkAdapter));
                  }
                  catch (VimException vimEx)
                  {
                     // A failed attach is handed to the error service and adds no task.
                     CoreServiceFactory.CoreService.ErrorService.ProcessError(vimEx);
                  }
                  break;

               default:
                  // An unrecognised parameter set replaces the task list with null, which is what
                  // DoWork then returns.
                  tasks = null;
                  break;
            }
         }

         return tasks;
      }

      /// <summary>
      /// Builds "Name: value" pairs joined by the separator. Strings are included when non-empty,
      /// and flags or type only when their Specified flag is set.
      /// </summary>
      private string JoinPassedParameters(string separator)
      {
         var sb = new StringBuilder();
         if (!string.IsNullOrEmpty(MacAddress))
         {
            sb.AppendFormat("{0}: {1}{2}", "MacAddress", MacAddress, separator);
         }
         if (!string.IsNullOrEmpty(NetworkName))
         {
            sb.AppendFormat("{0}: {1}{2}", "NetworkName", NetworkName, separator);
         }
         if (_startConnectedSpecified)
         {
            sb.AppendFormat("{0}: {1}{2}", "StartConnected", StartConnected, separator);
         }
         if (_connectedSpecified)
         {
            sb.AppendFormat("{0}: {1}{2}", "Connected", Connected, separator);
         }
         if (_wakeOnLanSpecified)
         {
            sb.AppendFormat("{0}: {1}{2}", "WakeOnLan", WakeOnLan, separator);
         }
         if (_typeSpecified)
         {
            sb.AppendFormat("{0}: {1}{2}", "Type", Type, separator);
         }

         // Removes the trailing separator; e.g. "NetworkName: VM Network, " becomes "NetworkName:
         // VM Network". An empty builder is left unchanged.
         if (sb.Length > separator.Length)
         {
            sb.Remove(sb.Length - separator.Length, separator.Length);
         }

         return sb.ToString();
      }

   }
}
