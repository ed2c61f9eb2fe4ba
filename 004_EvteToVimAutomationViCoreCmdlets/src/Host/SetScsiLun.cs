using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Management.Automation;

using EvteTo.VimAutomation.Sdk.Interop;
using EvteTo.VimAutomation.Sdk.Interop.V1;
using EvteTo.VimAutomation.Sdk.Types.V1.ErrorHandling.VimException;
using EvteTo.VimAutomation.Sdk.Util10;
using EvteTo.VimAutomation.ViCore.Cmdlets.Commands.Helpers;
using EvteTo.VimAutomation.ViCore.Interop;
using EvteTo.VimAutomation.ViCore.Interop.V1;
using EvteTo.VimAutomation.ViCore.Interop.V1.Host.Storage.Scsi;
using EvteTo.VimAutomation.ViCore.Interop.V1.Service;
using EvteTo.VimAutomation.ViCore.Interop.V1.Task;
using EvteTo.VimAutomation.ViCore.Types.V1;
using EvteTo.VimAutomation.ViCore.Types.V1.Host;
using EvteTo.VimAutomation.ViCore.Types.V1.Host.Storage.Scsi;
using EvteTo.VimAutomation.ViCore.Util10Ps.BaseCmdlet;
using EvteTo.VimAutomation.Sdk.Util10Ps.BaseCmdlet;
using BaseCmdlet = EvteTo.VimAutomation.ViCore.Util10Ps.BaseCmdlet.BaseCmdlet;
using EvteTo.VimAutomation.ViCore.Cmdlets.Commands.Framework;
using EvteTo.VimAutomation.Sdk.Util10.ErrorHandling;
using EvteTo.VimAutomation.ViCore.Util10;
using ErrorCategory = EvteTo.VimAutomation.Sdk.Types.V1.ErrorHandling.VimException.ErrorCategory;



namespace EvteTo.VimAutomation.ViCore.Cmdlets.Commands.Host
{

    #region Set-ScsiLun

    /// <summary>
    /// The Set-ScsiLun cmdlet is used to set the multipath policy and the paths for a LUN.
    /// </summary>
    [Cmdlet(VerbsCommon.Set, "ScsiLun", ConfirmImpact = ConfirmImpact.Medium, SupportsShouldProcess = true)]
    [OutputType(typeof(ScsiLun))]
    public class SetScsiLun : BaseCmdlet
    {
        #region Parameters

        /// <summary>
        /// HostStorageSurrogateMember.
        /// </summary>
        private ScsiLun[] _scsiLun;

        /// <summary>
        /// IN: The multipathing policy for the path when policy is set to fixed. <br />
        /// This parameter is required for FIXED policy if no preferred path is specified for the LUN.
        /// </summary>
        private ScsiLunMultipathPolicy _multipathPolicy;

        /// <summary>
        /// Specifies if the MultipathPolicy parameter is specified.
        /// </summary>
        private bool _multipathPolicySpecified;

        /// <summary>
        /// IN: The preferred path for the LUN when multipath policy is specified as Fixed. <br />
        /// This parameter is required when no multipath policy is specified for the LUN.
        /// </summary>
        private ScsiLunPath _preferredPath;

        /// <summary>
        /// IN: Specifies the maximum number of I/O commands that are sent down a particular path before Round Robin switches to another path.
        /// </summary>
        private int _commandsToSwitchPath;

        /// <summary>
        /// Specifies if the CommandsToSwitchPath parameter is specified.
        /// </summary>
        private bool _commandsToSwitchPathSpecified;

        /// <summary>
        /// IN: The number of sectors (512-byte disk blocks) per I/O command until Round Robin switches to the next path. <br />
        /// This is used to switch paths based on the number of sectors per command.
        /// </summary>
        private int _blocksToSwitchPath;

        /// <summary>
        /// Specifies if the BlocksToSwitchPath parameter is specified.
        /// </summary>
        private bool _blocksToSwitchPathSpecified;

        /// <summary>
        /// IN: Specify this switch if you do not want the Round Robin multipathing policy to switch the path based on the number of I/O commands. <br />
        /// </summary>
        private bool _noCommandsSwitch;

        /// <summary>
        /// IN: Specify this switch if you do not want the Round Robin multipathing policy to switch the path based on the number of sectors.
        /// </summary>
        private bool _noBlocksSwitch;

        /// <summary>
        /// The multipathing policy for the path when policy is set to fixed. <br />
        /// This parameter is required for FIXED policy if no preferred path is specified for the LUN.
        /// </summary>
        [Parameter(ValueFromPipeline = true,  Position = 0)]
        [ValidateNotNull]
        public ScsiLunMultipathPolicy MultipathPolicy
        {
            get { return _multipathPolicy; }
            set
            {
                _multipathPolicy = value;
                // Recording that the setter ran is the only way to tell an explicit value from the
                // enum default, so DoWork passes null to the service when this flag is false.
                _multipathPolicySpecified = true;
            }
        }

        /// <summary>
        /// The preferred path for the LUN when multipath policy is specified as Fixed. <br />
        /// This parameter is required when no multipath policy is specified for the LUN.
        /// </summary>
        [ObnArgumentTransformation(typeof(ScsiLunPath), ContextPrincipalName="ScsiLun")]
        [Parameter(ValueFromPipeline = true,  Position = 1)]
        [ValidateNotNull]
        [ScsiLunPathTransformation]
        public ScsiLunPath PreferredPath
        {
            get { return _preferredPath; }
            set
            {
                _preferredPath = value;
            }
        }

        /// <summary>
        /// <para type="description">The IN/OUT ScsiLun to set.</para>
        /// </summary>
        [Parameter(Mandatory = true, ValueFromPipeline = true,  Position = 2)]
        [ValidateNotNull]
        public ScsiLun[] ScsiLun
        {
            get { return _scsiLun; }
            set { _scsiLun = value; }
        }


        /// <summary>
        /// Specifies the maximum number of I/O commands that are sent down a particular path before Round Robin switches to another path.
        /// </summary>
        [Parameter()]
        [ValidateNotNullOrEmpty]
        [ValidateRange(0, Int32.MaxValue)]
        public int CommandsToSwitchPath
        {
            get { return _commandsToSwitchPath; }
            set { _commandsToSwitchPath = value;
                // The flag separates an explicit 0 from "not given"; only a specified value is
                // forwarded, otherwise the service receives null and leaves the setting alone.
                _commandsToSwitchPathSpecified = true; }
        }

        /// <summary>
        /// The number of sectors (512-byte disk blocks) per I/O command until Round Robin switches to the next path. This is used to switch paths based on the number of sectors per command.
        /// </summary>
        [Parameter()]
        [ValidateNotNullOrEmpty()]
        [ValidateRange(0, Int32.MaxValue)]
        public int BlocksToSwitchPath
        {
            get { return _blocksToSwitchPath; }
            set { _blocksToSwitchPath = value;
                // As with CommandsToSwitchPath, the flag lets an explicit 0 be passed on while an
                // omitted value becomes null for the service.
                _blocksToSwitchPathSpecified = true;
            }
        }

        /// <summary>
        /// Specify this switch if you do not want the Round Robin multipathing policy to switch the path based on the number of I/O commands.
        /// </summary>
        [Parameter()]
        public SwitchParameter NoCommandsSwitch
        {
            get { return _noCommandsSwitch; }
            set { _noCommandsSwitch = value; }
        }

        /// <summary>
        /// Specify this switch if you do not want the Round Robin multipathing policy to switch the path based on the number of sectors.
        /// </summary>
        [Parameter()]
        public SwitchParameter NoBlocksSwitch
        {
            get { return _noBlocksSwitch; }
            set { _noBlocksSwitch = value; }
        }
        #endregion

        #region Constructors

        /// <summary>
        /// Constructor.
        /// </summary>
        public SetScsiLun()
        {
            _opName = Resources.Strings.Core_SetScsiLun_OperationName;
            // These are value-type parameters whose specified state lives in separate flags, so
            // they are kept out of the parameter backup.
            _parameterBackupHelper.SetPropertySkipList("CommandsToSwitchPath", "BlocksToSwitchPath", "MultipathPolicy");
        }

        #endregion

        #region Overrides

        protected override Type[] AffectedObjectTypes
        {
            get
            {
                return null;
            }
        }

        protected override void GetMoListFromCmdletParameter(out IList<EvteTo.VimAutomation.Sdk.Interop.V1.VIObjectCoreInterop> moList,
                                                                  out string parameterName,
                                                                  out bool isServerParameterObnOnly)
        {
            // Each LUN is handed to the base class as a core interop object; DoWork later casts
            // the same list back to ScsiLunInterop, so only LUN objects may go in here.
            moList = _scsiLun.ConvertToVersion<EvteTo.VimAutomation.Sdk.Interop.V1.VIObjectCoreInterop>().ToArray();
            parameterName = "ScsiLun";

            isServerParameterObnOnly = false;
        }

        protected override bool TryValidateParameterListEx_OnProcessRecord()
        {
            // Policy value 0 is the one that needs a preferred path; asking for it without
            // PreferredPath is rejected before any LUN is touched.
            if (_multipathPolicySpecified && _multipathPolicy == 0 && _preferredPath == null)
            {
                throw EvteTo.VimAutomation.ViCore.Util10.ExceptionHelper.NewInvalidArgument("Core_SetScsiLun_TryValidateParameterList_PreferredPathNoSpecified", "PreferredPath");
            }            

            // A preferred path is accepted only when no policy is given or the policy is 0, so the
            // two parameters never contradict each other.
            if (_preferredPath != null && _multipathPolicySpecified && _multipathPolicy != 0)
            {
                throw EvteTo.VimAutomation.ViCore.Util10.ExceptionHelper.NewInvalidArgument("Core_SetScsiLun_TryValidateParameterList_InvalidMultipathPolicy", "MultipathPolicy");
            }

            // NoCommandsSwitch sends 0 to the service, so an explicit nonzero CommandsToSwitchPath
            // would be silently dropped; that pair is refused. An explicit 0 agrees with the
            // switch and passes.
            if (_noCommandsSwitch && _commandsToSwitchPathSpecified && _commandsToSwitchPath != 0)
            { throw EvteTo.VimAutomation.Sdk.Util10.ErrorHandling.ExceptionHelper.CreateClientSideException("Core_SetScsiLun_TryValidateParameterList_CommandsToSwitchCollision", ErrorCategory.InvalidOperation, null, null, typeof(VimException), ResourceHelper.ResourceService, null); }

            // Same rule for sectors: NoBlocksSwitch with a nonzero BlocksToSwitchPath is a
            // conflict, while an explicit 0 is allowed.
            if (_noBlocksSwitch && _blocksToSwitchPathSpecified && _blocksToSwitchPath != 0)
            { throw EvteTo.VimAutomation.Sdk.Util10.ErrorHandling.ExceptionHelper.CreateClientSideException("Core_SetScsiLun_TryValidateParameterList_BlocksToSwitchCollision", ErrorCategory.InvalidOperation, null, null, typeof(VimException), ResourceHelper.ResourceService, null); }

            return true;
        }

        /// <summary>
        /// Each LUN is confirmed and updated on its own, and the updated LUN returned by the
        /// service is written to the pipeline; no tasks are returned for the base class to wait on.
        /// </summary>
        protected override List<TaskInterop> DoWork(VIAutomation client, List<EvteTo.VimAutomation.ViCore.Interop.V1.VIObjectCoreInterop> moList)
        {
            string actionmessage;
            string actioncaption;

            foreach (var scsiLun in moList.Cast<ScsiLunInterop>())
            {
                actionmessage = String.Format(Resources.Strings.Core_SetScsiLun_DoWork_ActionMessage, _opName, scsiLun.CanonicalName);
                actioncaption = Resources.Strings.Core_SetScsiLun_DoWork_ActionCaption;

                if (ShouldProcess(actionmessage, actionmessage, actioncaption))
                {
                    // Each switching limit is resolved in a fixed order: the No switch forces 0,
                    // otherwise a specified value is used, otherwise null leaves the current
                    // setting. For example, -NoCommandsSwitch -CommandsToSwitchPath 0 sends 0.
                    WriteObject(
                        client.StorageService.SetScsiLun(
                            scsiLun,
                            _multipathPolicySpecified ? _multipathPolicy : (ScsiLunMultipathPolicy?)null,
                            GetPreferredPath(scsiLun),                            
                            _noCommandsSwitch ? 0 :
                                _commandsToSwitchPathSpecified ? _commandsToSwitchPath : (int?)null,
                            _noBlocksSwitch ? 0 :
                                _blocksToSwitchPathSpecified ? _blocksToSwitchPath : (int?)null
                        )
                    );
                }
            }

            return new List<TaskInterop>();
        }

        #endregion

        #region Private Methods

        /// <summary>
        /// Resolves the preferred path name for one LUN. It returns null when no path was given,
        /// and also when the path belongs to a different server connection than the LUN; in that
        /// case a non-terminating error is written and the LUN is still updated without a preferred
        /// path.
        /// </summary>
        private string GetPreferredPath(ScsiLunInterop scsiLun)
        {
            string preferredPath = null;

            if (_preferredPath != null)
            {
                // A path given as plain text is passed through unchanged with no server check,
                // since it carries no connection.
                if (_preferredPath is StringWrapperScsiLunPath)
                {
                    preferredPath = ((StringWrapperScsiLunPath) _preferredPath).String;                    
                }
                else
                {
                    var scsiLunPathInterop = _preferredPath.ConvertToVersion<ScsiLunPathInterop>();
                    // The path's connection must match the one in the LUN's Uid; a path object
                    // from another server names a path the LUN's host cannot resolve.
                    if (scsiLunPathInterop.Client.ConnectionId !=
                        EvteTo.VimAutomation.Sdk.Types.V1.DistinguishedName.GetConnectionDn(scsiLun.Uid))
                    {
                        _messageHelper.WriteNonTerminatingError(
                            EvteTo.VimAutomation.Sdk.Util10.ErrorHandling.ExceptionHelper.CreateClientSideException("Core_SetScsiLun_GetPreferredPath_PathFromDifferentServer", 
                            ErrorCategory.InvalidOperation, 
                            scsiLunPathInterop,
                            null,
                            typeof(VimException),
                            ResourceHelper.ResourceService,
                            scsiLunPathInterop.Client.ConnectionId));

                    }
                    else
                    {
                        preferredPath = _preferredPath.Name;
                    }
                }
            }

            return preferredPath;
        }

        #endregion 
    }

    #endregion
    #region Set-ScsiLunPath

    /// <summary>
    /// The Set-ScsiLunPath cmdlet is used to set the state and preferred state for a SCSI LUN path. <br />
    /// </summary>
    [Cmdlet(VerbsCommon.Set, "ScsiLunPath", ConfirmImpact = ConfirmImpact.Medium, SupportsShouldProcess = true)]
    [OutputType(typeof(ScsiLunPath))]
    public class SetScsiLunPath : BaseCmdlet
    {
        #region Parameters

        /// <summary>
        /// HostStorageSurrogateMember.
        /// </summary>
        private ScsiLunPath[] _scsiLunPath;

        /// <summary>
        /// IN: Specifies the state of the SCSI LUN path. It can either be active (is true) or dead (is false). <br />
        /// If specified as true and the current state of the SCSI LUN path is active, the cmdlet does not do anything. <br />
        /// If the argument is false, and the current state of the path is dead, the cmdlet will not do anything. <br />
        /// Otherwise, the cmdlet will try to bring the path to the state set by the parameter.
        /// </summary>
        private bool _active;

        /// <summary>
        /// Specifies if the ACtive parameter is specified.
        /// </summary>
        private bool _activeSpecified;

        /// <summary>
        /// IN: Specifies that the SCSI LUN path is to be set as preferred.
        /// </summary>
        private bool _preferred;

        /// <summary>
        /// Specifies the state of the SCSI LUN path. It can either be active (is true) or dead (is false). <br />
        /// If specified as true and the current state of the SCSI LUN path is active, the cmdlet does not do anything. <br />
        /// If the argument is false, and the current state of the path is dead, the cmdlet will not do anything. <br />
        /// Otherwise, the cmdlet will try to bring the path to the state set by the parameter.
        /// </summary>
        [Parameter(Position = 0)]
        [ValidateNotNullOrEmpty]
        public bool Active
        {
            get { return _active; }
            set { _active = value;
                // The flag lets Active $false be sent as false, while an omitted Active becomes
                // null and the path state is left as it is.
                _activeSpecified = true;
            }
        }


        /// <summary>
        /// The paths to the LUN. The conversions for each path as shown on the output from Get-ScsiLun can also used for this parameter. <br />
        /// To obtain more information about the LUN path display several properties of the LUN path. <br />
        /// Use the <c>Format-List Object.PropertyName</c> »<c> ScsiLunPath </c> command to format important properties about the LUN path.. <br />
        /// </summary>
        [Parameter(Mandatory = true, ValueFromPipeline = true,  Position = 1)]
        [ValidateNotNull]
        public ScsiLunPath[] ScsiLunPath
        {
            get { return _scsiLunPath; }
            set
            {
                _scsiLunPath = value;
            }
        }
        
        [Parameter()]
        public SwitchParameter Preferred
        {
            get { return _preferred; }
            set { _preferred = value; }
        }


        #endregion

        #region Constructors

        /// <summary>
        /// Constructor.
        /// </summary>
        public SetScsiLunPath()
        {
            _opName = Resources.Strings.Core_SetScsiLunPath_OperationName;
            // Active is a bool whose presence is tracked by its own flag, so it is kept out of the
            // parameter backup.
            _parameterBackupHelper.SetPropertySkipList("Active");
        }

        #endregion

        #region Overrides
        protected override Type[] AffectedObjectTypes
        {
            get
            {
                return null;
            }
        }

        protected override void GetMoListFromCmdletParameter(out IList<EvteTo.VimAutomation.Sdk.Interop.V1.VIObjectCoreInterop> moList,
                                                                  out string parameterName,
                                                                  out bool isServerParameterObnOnly)
        {
            moList = _scsiLunPath.ConvertToVersion<EvteTo.VimAutomation.Sdk.Interop.V1.VIObjectCoreInterop>().ToArray();
            parameterName = "ScsiLunPath";

            isServerParameterObnOnly = false;
        }

        protected override List<TaskInterop> DoWork(VIAutomation client, List<EvteTo.VimAutomation.ViCore.Interop.V1.VIObjectCoreInterop> moList)
        {
            string actionmessage;
            string actioncaption;

            foreach (var scsiLunPath in moList.Cast<ScsiLunPathInterop>())
            {
                actionmessage = String.Format(Resources.Strings.Core_SetScsiLunPath_DoWork_ActionMessage, _opName, scsiLunPath.Name);
                actioncaption = Resources.Strings.Core_SetScsiLunPath_DoWork_ActionCaption;

                if (ShouldProcess(actionmessage, actionmessage, actioncaption))
                {                    
                    // Preferred is always sent as a plain bool, so leaving out the switch passes
                    // false, not "unchanged"; only Active has an unset state.
                    WriteObject(
                        client.StorageService.SetScsiLunPath(
                            scsiLunPath,
                            _activeSpecified ? _active : (bool?)null,
                            _preferred
                        )
                    );
                }
            }

            return new List<TaskInterop>();
        }

        #endregion

    }

    #endregion

}
