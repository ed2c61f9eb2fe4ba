using EvteTo.VimAutomation.ViCore.Types.V1.Inventory;

namespace EvteTo.VimAutomation.ViCore.Cmdlets.Commands
{
    using System;
    using System.Collections.Generic;
    using System.Management.Automation;

    using EvteTo.VimAutomation.Common;
    using EvteTo.VimAutomation.ViCore.Cmdlets.Commands.Framework.DefaultValue;
    using EvteTo.VimAutomation.ViCore.Cmdlets.Resources;
    using EvteTo.VimAutomation.ViCore.Interop.V1;
    using EvteTo.VimAutomation.ViCore.Interop.V1.DatastoreManagement;
    using EvteTo.VimAutomation.ViCore.Interop.V1.Service;
    using EvteTo.VimAutomation.ViCore.Interop.V1.Task;
    using EvteTo.VimAutomation.ViCore.Types.V1;
    using EvteTo.VimAutomation.ViCore.Types.V1.DatastoreManagement;

    using EvteTo.VimAutomation.Sdk.Types.V1;
    using EvteTo.VimAutomation.Sdk.Types.V1.ErrorHandling.VimException;
    using EvteTo.VimAutomation.Sdk.Util10;
    using EvteTo.VimAutomation.Sdk.Util10.ErrorHandling;
    using EvteTo.VimAutomation.Sdk.Util10Ps.BaseCmdlet;
    using EvteTo.VimAutomation.ViCore.Util10.Utils;
    using EvteTo.VimAutomation.ViCore.Util10;
    using EvteTo.VimAutomation.ViCore.Util10Ps.BaseCmdlet;
    using EvteTo.VimAutomation.ViCore.Util10Ps.Provider;
    using ExceptionHelper = EvteTo.VimAutomation.Sdk.Util10.ErrorHandling.ExceptionHelper;

    /// <summary>
    /// <para type="synopsis">
   /// Use the Move-Datastore cmdlet to move the specified datastore from its current parent folder to the destination folder.
    /// </para>
    /// <para type="description">
   /// Use the Move-Datastore cmdlet to move the specified datastore from its current parent folder to the destination folder. In 
    /// addition to moving the datastore to a different folder, the cmdlet updates the inventory structure and permissions of the 
    /// destination folder that affect the datastore.
    /// </para>
   /// <para type="link" uri="(Get-Datastore)">
   /// Get-Datastore
   /// </para>
    /// <example>
    ///     <para>Move the specified datastores to a specific folder in a specific data center.</para>
    ///     <code>
    ///         Get-Datastore -Name test101, my92datastore | Move-Datastore -Destination (Get-Folder -Name myij2Folder -Location (Get-Datacenter -Name myDatacenter101))
    ///     </code>
    /// </example>
    
   [Cmdlet(VerbsCommon.Move, "Datastore", SupportsShouldProcess = true, ConfirmImpact = ConfirmImpact.Medium)]
   [OutputType(typeof(Datastore))]

   public class MoveDatastore : EvteTo.VimAutomation.ViCore.Util10Ps.BaseCmdlet.BaseCmdlet
    {
        #region Cmdlet parameters

        #region optional parameters

       /// <summary>
       /// Starts from a default array instead of null, so conversion in
       /// GetMoListFromCmdletParameter has a value even when nothing is bound; ViParameter still
       /// marks it as mandatory.
       /// </summary>
       private Datastore[] _datastore = DefaultDatastoreValue.ArrayInstance;

        /// <summary>
        /// <para type="description">
        /// Specify the datastore.
        /// </para>
        /// </summary>
        [Parameter(Position = 0, ValueFromPipeline = true)]
        [ProviderContext(SearchUp = true)]
        [ViParameter(Mandatory = true)]
        [ObnArgumentTransformation(typeof(Datastore))]
        public Datastore[] Datastore
        {
            get
            {
                return this._datastore;
            }

            set
            {
                this._datastore = value;
            }
        }

        #endregion

        #region mandatory parameters

       /// <summary>
       /// Accepts a folder, datacenter or datastore cluster; the name lookup is critical, so a
       /// destination that cannot be resolved stops the command.
       /// </summary>
       private VIObject _destination;

        /// <summary>
        /// <para type="description">Specify a target folder.
        /// </para>
        /// </summary>
        [Parameter(Position = 1)]
        [ValidateNotNullOrEmpty]
        [ObnArgumentTransformation(typeof(Folder), typeof(Datacenter), typeof( DatastoreCluster ), Critical = true)]
        [ViParameter(Mandatory = true)]
        public VIObject Destination
        {
            get
            {
                return this._destination;
            }

            set
            {
                this._destination = value;
            }
        }

        #endregion

        #region generic base cmdlet parameters

       private VIServer[] _server;

        /// <summary>
        /// <para type="description">
        /// Specifies the vCenter Server systems on which you want to run the cmdlet. If no value is passed to this parameter, the command runs on the DefaultVIServers.
        /// </para>
        /// </summary>
        [Parameter]
        [ObnArgumentTransformation(typeof(VIServer), Critical = true)]
        public VIServer[] Server
        {
            get
            {
                return this._server;
            }

            set
            {
                this._server = value;
            }
        }

        #endregion

        #endregion

        #region CmdLets implementation

        /// <summary>
        /// Specification of connections that should be used by the cmdlet.
        /// </summary>
        public override List<VIConnection> ConnectionListFromParameter
        {
            get { return GetConnectionListFromParameter( Server ); }
        }

        /// <summary>
        /// Checks once per record that the destination can hold datastores, before any move is
        /// attempted.
        /// </summary>
        protected override bool TryValidateParameterListEx_OnProcessRecord()
        {
            SharedParameterHelper.TryValidateDatastoreParentContainer(_destination.ConvertToVersion<VIObjectInterop>());
            return true;
        }

        protected override void GetMoListFromCmdletParameter( out IList<EvteTo.VimAutomation.Sdk.Interop.V1.VIObjectCoreInterop> moList, out string parameterName, out bool isServerParameterObnOnly )
      {
         parameterName = "Datastore";
         moList = _datastore.ConvertToVersion<EvteTo.VimAutomation.Sdk.Interop.V1.VIObjectCoreInterop>();
         // True means the Server parameter is used only to resolve names, not to filter objects
         // passed in directly.
         isServerParameterObnOnly = true;
      }

        /// <summary>
        /// <para type="description">Affected object/objects by the cmdlet</para>
        /// </summary>
        protected override Type[] AffectedObjectTypes
        {
            get
            {
                return new Type[] { typeof(DatastoreInterop) };
            }
        }

        /// <summary>
        /// Returns one task per datastore that was confirmed and moved; skipped or failed
        /// datastores add nothing to the list.
        /// </summary>
        protected override List<TaskInterop> DoWork(VIAutomation client, List<VIObjectCoreInterop> moList)
        {

            List<TaskInterop> result = new List<TaskInterop>();

            // A null list is replaced by a default so the loop runs zero times instead of
            // throwing.
            List<VIObjectCoreInterop> moCoreList = moList.NullToDefault<List<VIObjectCoreInterop>>();

            string actionCaption = Strings.Core_MoveDatastore_DoWork_ActionCaption;

            foreach (DatastoreInterop datastoreInterop in moCoreList)
            {
                // The destination name is formatted into each confirmation, for example "Move
                // datastore 'ds1' to 'Storage'".
                string friendlyName = GenericServerCallHelper.GetViObjectFriendlyName((VIObjectInterop)_destination);
                string actionName = string.Format( Strings.Core_MoveDatastore_DoWork_ActionMessage, datastoreInterop.Name, friendlyName);
                if (this.ShouldProcess(actionName, actionName, actionCaption))
                {                    
                    try
                    {
                        result.Add(client.StorageService.MoveDatastore(datastoreInterop, _destination.ConvertToVersion<VIObjectInterop>()));
                    }
                    catch (DestinationNotFoundException destNotFoundException)
                    {
                        throw ExceptionHelper.MakeDistributedTerminatingError<DestinationNotFoundException>(destNotFoundException);
                    }
                    catch (VimException vimException)
                    {
                        EvteTo.VimAutomation.Sdk.Interop.V1.CoreServiceFactory.CoreService.ErrorService.ProcessError(vimException);                        
                    }
                }
            }
            return result;
        }
        #endregion
    }
}
