/*
 * Renames virtual port groups, changes their VLAN ID, or both, and writes each updated port group
 * to the pipeline. Before any group is processed, begin-processing validation rejects a call that
 * gives neither a name nor a VLAN ID. The VLanId setter records that the value was supplied, so
 * DoWork sends null for an omitted VLAN ID rather than 0. DoWork handles each group under
 * ShouldProcess through the VirtualNetworkService of the client argument. A VimException is
 * written as a non-terminating error, and the loop continues with the next group.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Management.Automation;

using EvteTo.VimAutomation.Sdk.Interop;
using EvteTo.VimAutomation.Sdk.Interop.V1;
using EvteTo.VimAutomation.Sdk.Types.V1.ErrorHandling.VimException;
using EvteTo.VimAutomation.ViCore.Interop;
using EvteTo.VimAutomation.ViCore.Interop.V1;
using EvteTo.VimAutomation.ViCore.Interop.V1.Host.Networking;
using EvteTo.VimAutomation.ViCore.Interop.V1.Task;
using EvteTo.VimAutomation.ViCore.Types.V1;
using EvteTo.VimAutomation.ViCore.Types.V1.Host.Networking;
using EvteTo.VimAutomation.Sdk.Util10.ErrorHandling;
using EvteTo.VimAutomation.Sdk.Util10;
using EvteTo.VimAutomation.ViCore.Util10;
using EvteTo.VimAutomation.ViCore.Util10Ps.BaseCmdlet;
using EvteTo.VimAutomation.Sdk.Util10Ps.BaseCmdlet;
using BaseCmdlet = EvteTo.VimAutomation.ViCore.Util10Ps.BaseCmdlet.BaseCmdlet;
using EvteTo.VimAutomation.ViCore.Cmdlets.Commands.Helpers;
using EvteTo.VimAutomation.ViCore.Cmdlets.Commands.Framework;
using EvteTo.VimAutomation.ViCore.Interop.V1.Host;
using EvteTo.VimAutomation.ViCore.Types.V1.Host;
using ErrorCategory = EvteTo.VimAutomation.Sdk.Types.V1.ErrorHandling.VimException.ErrorCategory;

namespace EvteTo.VimAutomation.ViCore.Cmdlets.Commands
{
    #region Set-VirtualPortGroup

    using VirtualPortGroup = EvteTo.VimAutomation.ViCore.Types.V1.Host.Networking.VirtualPortGroup;

    /// <summary>
    /// The Set-VirtualPortGroup cmdlet sets the specified VirtualPortGroup objects with the specified properties.
    /// </summary>
    [Cmdlet(VerbsCommon.Set, "VirtualPortGroup",
        ConfirmImpact = ConfirmImpact.Medium, SupportsShouldProcess = true)]
    [OutputType(typeof(VirtualPortGroup))]
    public class SetVirtualPortGroup : BaseCmdlet
    {
        #region Parameters
        /// <summary>
        /// EvteTo.VimAutomation.Cmdlets.Types.HostNetworkingSurrogateMember.
        /// </summary>
        private VirtualPortGroup[] _virtualPortGroup;

        /// <summary>
        /// IN: The new name for this port group.
        /// </summary>
        private string _name;

        /// <summary>
        /// IN: The new VLAN ID for this port group.
        /// </summary>
        private int _vLanId;

        /// <summary>
        /// IN: Is the VLAN ID parameter specified?
        /// </summary>
        private bool _vLanIdSpecified;

        /// <summary>
        /// The new name for this port group.
        /// </summary>
        [Parameter()]
        [ValidateNotNullOrEmpty]
        public string Name
        {
            get { return _name; }
            set { _name = value; }
        }

        /// <summary>
        /// The new VLAN ID for this port group.
        /// </summary>
        [Parameter()]
        [ValidateRange(0, 4095)]
        public int VLanId
        {
            get { return _vLanId; }
            set
            {
                _vLanId = value;
                // 0 is inside the allowed range of 0 to 4095. This flag is what separates an
                // explicit -VLanId 0, sent as 0, from an omitted VLanId, sent as null.
                _vLanIdSpecified = true;
            }
        }

        /// <summary>
        /// The IN/OUT ObjectService to process.
        /// </summary>
        [Parameter(Position = 0, Mandatory = true, ValueFromPipeline = true)]
        [ValidateNotNullOrEmpty]
        public VirtualPortGroup[] VirtualPortGroup
        {
            get { return _virtualPortGroup; }
            set { _virtualPortGroup = value; }
        }

        #endregion

        #region Constructors

        /// <summary>
        /// Instance contructor.
        /// </summary>
        public SetVirtualPortGroup()
        {
            _opName = ResourceHelper.ResourceService.GetString("Core_SetVirtualPortGroup_Ctor_OperationName");
            // VLanId is the only parameter here with a Specified flag, and it is the only entry in
            // the skip list.
            _parameterBackupHelper.SetPropertySkipList("VLanId");
        }

        #endregion

        #region BaseCmdlet Overrides
        protected override Type[] AffectedObjectTypes
        {
            get { return null; }
        }

        protected override void GetMoListFromCmdletParameter(out IList<EvteTo.VimAutomation.Sdk.Interop.V1.VIObjectCoreInterop> moList,
                                                                  out string parameterName,
                                                                  out bool isServerParameterObnOnly)
        {
            // The bound port groups are converted to the core interop version. The parameter name
            // returned alongside them is VirtualPortGroup.
            moList = _virtualPortGroup.ConvertToVersion<EvteTo.VimAutomation.Sdk.Interop.V1.VIObjectCoreInterop>().ToArray();
            parameterName = "VirtualPortGroup";

            isServerParameterObnOnly = false;
        }

        protected override void TryValidateParameterList_OnBeginProcessing()
        {
            // ValidateNotNullOrEmpty already rejects an empty Name at binding, so an empty _name
            // here means Name was not given. The InvalidArgument thrown is terminating and names
            // the Name parameter, so no group is touched.
            if (string.IsNullOrEmpty(_name) && _vLanIdSpecified == false)
            {
                throw new EvteTo.VimAutomation.ViCore.Types.V1.ErrorHandling.InvalidArgument("Core_SetVirtualPortGroup_TryValidateParameterList_OnBeginProcessing_InvalidArgument",
                    ErrorCategory.InvalidArgument, EvteTo.VimAutomation.ViCore.Cmdlets.Resources.Strings.Core_SetVirtualPortGroup_TryValidateParameterList_OnBeginProcessing_InvalidArgument, VimExceptionSeverity.Terminating, null, null, null, null, null, null, "Name");
            }
        }

        protected override List<TaskInterop> DoWork(VIAutomation client, List<EvteTo.VimAutomation.ViCore.Interop.V1.VIObjectCoreInterop> moList)
        {
            foreach (var vpg in moList.Cast<VirtualPortGroupInterop>())
            {
                // The message and caption text are looked up from resource strings by key on each
                // pass through the loop.
                string actionmessage = String.Format(ResourceHelper.ResourceService.GetString("Core_SetCustomizationSpec_DoWork_ActionMessage"), _opName, vpg.Name);
                if (ShouldProcess(
                    actionmessage,
                    actionmessage,
                    ResourceHelper.ResourceService.GetString("Core_NewVirtualPortGroup_DoWork_ActionCaption")))
                {
                    // Only the service call is guarded, so a group declined by ShouldProcess never
                    // reaches the try block.
                    try
                    {
                        // Name passes through as bound, so it is null when omitted. The second
                        // WriteObject argument, true, enumerates the result if the service returns
                        // a collection.
                        WriteObject(
                            client.VirtualNetworkService.SetVirtualPortGroup(
                                vpg,
                                Name,
                                _vLanIdSpecified ? VLanId : (int?)null
                            ),
                            true
                        );
                    }
                    catch (VimException vimException)
                    {
                        // The error is non-terminating, so the remaining port groups are still
                        // processed.
                        _messageHelper.WriteNonTerminatingError(vimException);
                    }
                }
            }
            // Output was already written inside the loop, so the list of tasks returned is empty.
            return new List<TaskInterop>();
        }
        #endregion
    }

    #endregion
}
