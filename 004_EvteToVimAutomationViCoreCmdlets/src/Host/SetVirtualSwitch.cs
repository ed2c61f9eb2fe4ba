/*
 * Changes the port count, MTU and, through a deprecated parameter, the physical NIC list of
 * virtual switches, and writes each updated switch to the pipeline. The NumPorts and Mtu setters
 * record whether a value was supplied, so DoWork can send null for an omitted value instead of its
 * default of 0. GetMoListFromCmdletParameter and ConnectionListFromParameter hand the base cmdlet
 * the switches to process and the servers to use. DoWork then handles the switches one at a time
 * under ShouldProcess. A VimException on one switch goes to the error service, and the loop moves
 * on to the next switch.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Management.Automation;
using EvteTo.VimAutomation.Sdk.Interop;
using EvteTo.VimAutomation.Sdk.Interop.V1;
using EvteTo.VimAutomation.Sdk.Types.V1.ErrorHandling.VimException;
using EvteTo.VimAutomation.Sdk.Util10.ErrorHandling;
using EvteTo.VimAutomation.ViCore.Cmdlets.Commands.Helpers;
using EvteTo.VimAutomation.ViCore.Interop;
using EvteTo.VimAutomation.ViCore.Interop.V1;
using EvteTo.VimAutomation.ViCore.Interop.V1.Host;
using EvteTo.VimAutomation.ViCore.Interop.V1.Host.Networking;
using EvteTo.VimAutomation.ViCore.Interop.V1.Task;
using EvteTo.VimAutomation.ViCore.Types.V1;
using EvteTo.VimAutomation.ViCore.Types.V1.Host;
using EvteTo.VimAutomation.ViCore.Types.V1.Host.Networking;
using EvteTo.VimAutomation.ViCore.Util10;
using EvteTo.VimAutomation.ViCore.Util10Ps.BaseCmdlet;
using EvteTo.VimAutomation.Sdk.Util10Ps.BaseCmdlet;
using BaseCmdlet = EvteTo.VimAutomation.ViCore.Util10Ps.BaseCmdlet.BaseCmdlet;

namespace EvteTo.VimAutomation.ViCore.Cmdlets.Commands.Host
{
    /// <summary>
    /// Sets the properties of the specified virtual switches.
    /// </summary>
    [Cmdlet(VerbsCommon.Set, "VirtualSwitch", ConfirmImpact = ConfirmImpact.High, SupportsShouldProcess = true)]
    [OutputType(typeof(VirtualSwitch))]
    public class SetVirtualSwitch : BaseCmdlet
    {
        #region Input properties

        /// <summary>
        /// HostNetworkingSurrogateMember.
        /// </summary>
        private VirtualSwitch[] _virtualSwitch;

        /// <summary>
        /// IN: The number of ports this virtual switch should contain.
        /// </summary>
        private int _numPorts;

        /// <summary>
        /// IN: Is the NumPorts parameter specified?
        /// </summary>
        private bool _numPortsSpecified;

        /// <summary>
        /// IN: An array of VMNicSetSurrogateMember.
        /// </summary>
        private string[] _nic;

        /// <summary>
        /// IN: The Maximum Transfer Unit, in bytes, to be used by this virtual switch.
        /// </summary>
        private int _mtu;

        /// <summary>
        /// IN: Is the Mtu parameter specified?
        /// </summary>
        private bool _mtuSpecified;

        /// <summary>
        /// The virtual switches to modify.
        /// </summary>
        [ObnArgumentTransformation(typeof(VirtualSwitch))]
        [Parameter(Position=0, ValueFromPipeline=true)]
        [ViParameter(Mandatory = true)]
        [ValidateNotNull()]
        public VirtualSwitch[] VirtualSwitch
        {
            get { return _virtualSwitch; }
            set { _virtualSwitch = value; }
        }

        /// <summary>
        /// The number of ports this virtual switch should contain.
        /// </summary>
        [Parameter(Position = 1)]
        [ValidateNotNullOrEmpty()]
        public int NumPorts
        {
            get { return _numPorts; }
            set { _numPorts = value;
                // An int field defaults to 0, so this flag is the only way DoWork can tell an
                // explicit -NumPorts 0 from an omitted parameter.
                _numPortsSpecified = true;
            }
        }

        /// <summary>
        /// An array of VMNicSetSurrogateMember.
        /// </summary>
        [Parameter(Position = 2)]
        [ValidateNotNull()]
        [Obsolete("This parameter is deprecated. Use Add-VirtualSwitchPhysicalNetworkAdapter instead.")]
        public string[] Nic
        {
            get
            {
                return _nic;
            }
            set
            {
                _nic = value;
                // Binding Nic registers the deprecation warning every time. The value is still
                // stored and passed to the service in DoWork.
                RegisterObsoleteWarning(Resources.Strings.Core_SetVirtualSwitch_Nic_Obsolete, true);
            }
        }

        /// <summary>
        /// The Maximum Transfer Unit, in bytes, to be used by this virtual switch.
        /// </summary>
        [Parameter(Position = 3)]
        [ValidateNotNullOrEmpty()]
        [ValidateRange(0, Int32.MaxValue)]
        public int Mtu
        {
            get { return _mtu; }
            set { _mtu = value;
                // ValidateRange accepts 0, so an explicit -Mtu 0 is sent as 0. Without this flag
                // it would look the same as an omitted Mtu, which is sent as null.
                _mtuSpecified = true;
            }
        }

        /// <summary>
        /// The servers to which to search against.
        /// </summary>
        [Parameter()]
        [ObnArgumentTransformation(typeof(VIServer), Critical = true)]
        public VIServer[] Server { get; set; }
        #endregion

        #region Constructors

        /// <summary>
        /// Instance contructor.
        /// </summary>
        public SetVirtualSwitch()
        {
            _opName = Resources.Strings.Core_SetVirtualSwitch_OperationName;
            // The skip list holds exactly the two parameters whose setters also set a Specified
            // flag.
            _parameterBackupHelper.SetPropertySkipList("NumPorts", "Mtu");
        }
        #endregion

        #region BaseCmdlet Overrides

        protected override Type[] AffectedObjectTypes
        {
            // This cmdlet reports VMHost as the affected object type, whereas the other cmdlets
            // here return null.
            get { return new Type[] { typeof(EvteTo.VimAutomation.ViCore.Types.V1.Inventory.VMHost) }; }
        }

        protected override void GetMoListFromCmdletParameter(out IList<EvteTo.VimAutomation.Sdk.Interop.V1.VIObjectCoreInterop> moList,
                                                                  out string parameterName,
                                                                  out bool isServerParameterObnOnly)
        {
            // The bound switches are converted to the core interop version. The parameter name
            // given with them ties the list back to the VirtualSwitch parameter.
            moList = _virtualSwitch.ConvertToVersion<EvteTo.VimAutomation.Sdk.Interop.V1.VIObjectCoreInterop>().ToArray();
            parameterName = "VirtualSwitch";

            isServerParameterObnOnly = false;
        }

        /// <summary>
        /// Gets the connection list from the parameter.
        /// </summary>
        public override List<EvteTo.VimAutomation.Sdk.Types.V1.VIConnection> ConnectionListFromParameter
        {
            get
            {
                // The connections are built from the Server parameter rather than taken from the
                // switch objects.
                return GetConnectionListFromParameter(Server);
            }
        }

        protected override List<TaskInterop> DoWork(VIAutomation client, List<EvteTo.VimAutomation.ViCore.Interop.V1.VIObjectCoreInterop> moList)
        {
            foreach (var vswitch in moList.Cast<VirtualSwitchInterop>())
            {
                try
                {
                    string actionmessage = String.Format(Resources.Strings.Core_SetVirtualSwitch_DoWork_ActionMessage, _opName, vswitch.Name);
                    string actioncaption = Resources.Strings.Core_SetVirtualSwitch_DoWork_ActionCaption;

                    if (ShouldProcess(actionmessage, actionmessage, actioncaption))
                    {
                        // The call goes through each switch's own Client rather than the client
                        // argument, so the change runs on the server that switch belongs to. For
                        // example, -NumPorts 64 with Mtu omitted passes (64, _nic, null).
                        var returnSwitch = vswitch.Client.VirtualNetworkService.SetVirtualSwitch(vswitch, _numPortsSpecified ? _numPorts : (int?)null, _nic, _mtuSpecified ? _mtu : (int?)null);

                        // When the service returns null, nothing is written for this switch.
                        if (returnSwitch != null)
                        {
                            WriteObject(returnSwitch);
                        }
                    }
                }
                catch (VimException vimException)
                {
                    // The catch sits inside the loop, so a failure on one switch still lets the
                    // remaining switches be processed.
                    CoreServiceFactory.CoreService.ErrorService.ProcessError(vimException);
                }
            }
            // Results are written directly as each switch is handled, so the list of tasks
            // returned is empty.
            return new List<TaskInterop>();
        }
        #endregion
    }
}
