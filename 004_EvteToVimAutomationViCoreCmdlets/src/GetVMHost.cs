/*
 * Implements a cmdlet that returns VM hosts, either by converting RelatedObject inputs directly or
 * by querying the inventory through a per-connection GetVMHostWorker. GetMoListFromCmdletParameter
 * merges the Location, VM, ResourcePool, Datastore, DistributedSwitch and Tag arguments into one
 * deduplicated object list. CreateWorker builds a worker from a given object list plus the name,
 * id, recursion and state filters. The worker sorts that list by object type and makes a single
 * GetVMHostStream query, choosing the id path whenever ids were given. Hosts reach the output
 * through WriteOutput, in both the cmdlet and the worker.
 */
using System;
using System.Collections.Generic;
using System.Management.Automation;
using EvteTo.VimAutomation.ViCore.Cmdlets.Commands.Framework;
using EvteTo.VimAutomation.ViCore.Interop.V1;
using EvteTo.VimAutomation.ViCore.Interop.V1.DatastoreManagement;
using EvteTo.VimAutomation.ViCore.Interop.V1.Host.Networking;
using EvteTo.VimAutomation.ViCore.Interop.V1.Inventory;
using EvteTo.VimAutomation.ViCore.Interop.V1.Task;
using EvteTo.VimAutomation.ViCore.Interop.V1.Tagging;
using EvteTo.VimAutomation.ViCore.Types.V1;
using EvteTo.VimAutomation.ViCore.Types.V1.DatastoreManagement;
using EvteTo.VimAutomation.ViCore.Types.V1.ErrorHandling;
using EvteTo.VimAutomation.ViCore.Types.V1.Host;
using EvteTo.VimAutomation.ViCore.Types.V1.Host.Networking;
using EvteTo.VimAutomation.ViCore.Types.V1.Inventory;
using EvteTo.VimAutomation.ViCore.Types.V1.RelatedObject;
using EvteTo.VimAutomation.ViCore.Types.V1.Tagging;
using EvteTo.VimAutomation.ViCore.Util10Ps.Provider;
using EvteTo.VimAutomation.ViCore.Util10Ps.Utils.VersionAgnostic;
using EvteTo.VimAutomation.Sdk.Util10;
using EvteTo.VimAutomation.Sdk.Util10.ErrorHandling;
using EvteTo.VimAutomation.Sdk.Util10Ps.BaseCmdlet;

namespace EvteTo.VimAutomation.ViCore.Cmdlets.Commands
{
   /// <summary>
   /// Get ESX/esx hosts
   /// </summary>
   [Cmdlet(VerbsCommon.Get, "VMHost", DefaultParameterSetName = "Default", ConfirmImpact = ConfirmImpact.None)]
   [OutputType(typeof(VMHost))]
   public class GetVMHost :
      ContainerCmdletBase,
      ParallelConnectionExecutor
   {
      #region consts

      /// <summary>
      /// Compared against ParameterSetName in ProcessRecordErrorHandled to pick the related-object
      /// path over the inventory query.
      /// </summary>
      private const string RELATED_OBJECT_PARAMETER_SET = "RelatedObject";

      /// <summary>
      /// Equal to the literal "DistributedSwitch" used on Name and Server, so all these attributes
      /// name the same parameter set.
      /// </summary>
      private const string VDS_PARAMSET_NAME = "DistributedSwitch";

      private const string SECONDARY_PARAMSET_NAME = "SecondaryParameterSet";
      #endregion

      #region backing fields

      /// <summary>
      /// Read only by GetMoListFromCmdletParameter, which folds it into the shared object list.
      /// </summary>
      private StorageResource[] _datastore;
      private EvteTo.VimAutomation.ViCore.Types.V1.Inventory.ResourcePool[] _resourcePool;
      private VirtualMachine[] _vm;
      /// <summary>
      /// Not merged into the object list; CreateWorker hands it to the worker as a separate state
      /// filter.
      /// </summary>
      private VMHostState[] _state;
      private DistributedSwitch[] _distributedSwitch;

      #endregion

      #region private members

      /// <summary>
      /// Builds one object list from every object-valued parameter and a comma-separated name list
      /// of the parameters that contributed. For example, if Location and Tag are given,
      /// parameterName grows to ", Location, Tag" and is trimmed to "Location, Tag".
      /// </summary>
      protected override void GetMoListFromCmdletParameter(out IList<EvteTo.VimAutomation.Sdk.Interop.V1.VIObjectCoreInterop> moList, out string parameterName, out bool isServerParameterObnOnly)
      {
         // Starting from an empty string keeps the result empty when no object parameter was
         // given, and leaves a single leading separator for the trim below.
         parameterName = String.Empty;

         // exclude duplicates
         var givenObjects = new List<EvteTo.VimAutomation.Sdk.Types.V1.VIObjectCore>();

         // location parameter
         if (Location != null && Location.Length > 0)
         {
            // Each parameter appends its name with a leading ", "; only the first separator is
            // removed later.
            parameterName += ", Location";
            foreach (var loc in Location)
            {
               // Contains relies on the objects' equality, so an object passed twice, even through
               // two different parameters, enters the list once.
               if (!givenObjects.Contains(loc))
               {
                  givenObjects.Add(loc);
               }
            }
         }

         // VM parameter
         if (this._vm != null && this._vm.Length > 0)
         {
            parameterName += ", VM";
            foreach (var vm in this._vm)
            {
               if (!givenObjects.Contains(vm))
               {
                  givenObjects.Add(vm);
               }
            }
         }

         // ResourcePool parameter
         if (this._resourcePool != null && this._resourcePool.Length > 0)
         {
            parameterName += ", ResourcePool";
            foreach (var pool in this._resourcePool)
            {
               if (!givenObjects.Contains(pool))
               {
                  givenObjects.Add(pool);
               }
            }
         }

         // Datastore parameter
         if (this._datastore != null && this._datastore.Length > 0)
         {
            parameterName += ", Datastore";
            foreach (var ds in this._datastore)
            {
               if (!givenObjects.Contains(ds))
               {
                  givenObjects.Add(ds);
               }
            }
         }

         // vds parameter
         if (_distributedSwitch != null && _distributedSwitch.Length > 0)
         {
            parameterName += ", DistributedSwitch";
            foreach (var ds in _distributedSwitch)
            {
               if (!givenObjects.Contains(ds))
               {
                  givenObjects.Add(ds);
               }
            }
         }

         // Tag parameter
         if (!CommonUtil.IsEmpty(Tag))
         {
            // Tag is tested with CommonUtil.IsEmpty rather than the explicit null and length
            // checks used for the other parameters.
            parameterName += ", Tag";
            foreach (var tagAssignment in Tag)
            {
               if (!givenObjects.Contains(tagAssignment))
               {
                  givenObjects.Add(tagAssignment);
               }
            }
         }

         // Now trim the start - ", "
         parameterName = parameterName.TrimStart(new char[] {',', ' '});

         // convert to objectInterop collection
         // An empty list becomes null rather than an empty array; with no object parameters the
         // worker then gets no objects to scope its search.
         if (givenObjects.Count != 0)
         {
            // The core objects are converted to their interop form before being returned.
            moList = givenObjects.ConvertToVersion<VIObjectInterop>().ToArray();
         }
         else
         {
            moList = null;
         }

         // Always false here; GetVMQuestion sets the same output to true.
         isServerParameterObnOnly = false;
      }

      #endregion

      #region public cmdlet parameters

      /// <summary>
      /// Gets or sets the Name of the host to be fetched
      /// </summary>
      [ValidateNotNullOrEmpty]
      [Parameter(Position = 0, ParameterSetName = "Default")]
      [Parameter(Position = 0, ParameterSetName = "DistributedSwitch")]
      [Parameter(Position = 0, ParameterSetName = "SecondaryParameterSet")]
      public override string[] Name
      {
         // The override exists only to attach this cmdlet's parameter attributes; the value itself
         // is kept by the base class.
         get
         {
            return base.Name;
         }
         set
         {
            base.Name = value;
         }
      }

      /// <summary>
      /// Indicates that the search in the given locations is not recursive
      /// </summary>
      [Parameter(ParameterSetName = "Default")]
      [Parameter(ParameterSetName = "SecondaryParameterSet")]
      public override SwitchParameter NoRecursion
      {
         get
         {
            // The base field is passed to the worker, which inverts it into the recursive flag of
            // the query.
            return _noRecursion;
         }
         set
         {
            _noRecursion = value;
         }
      }

      /// <summary>
      /// VirtualMachine with which the ESX objects are associated
      /// </summary>
      [ObnArgumentTransformation(typeof(VirtualMachine), Critical = true)]
      [ValidateNotNullOrEmpty]
      [Parameter(ValueFromPipeline = true, ParameterSetName = "SecondaryParameterSet")]
      public VirtualMachine[] VM
      {
         get
         {
            return _vm;
         }
         set
         {
            _vm = value;
         }
      }

      /// <summary>
      /// Resource pool which contains the vms with which the ESX objects are associated
      /// </summary>
      [ObnArgumentTransformation(typeof(EvteTo.VimAutomation.ViCore.Types.V1.Inventory.ResourcePool))]
      [ValidateNotNullOrEmpty]
      [Parameter(ParameterSetName = "SecondaryParameterSet")]
      public EvteTo.VimAutomation.ViCore.Types.V1.Inventory.ResourcePool[] ResourcePool
      {
         get
         {
            return _resourcePool;
         }
         set
         {
            _resourcePool = value;
         }
      }

      /// <summary>
      /// Datastore which contains the vms with which the ESX objects are associated
      /// </summary>
      [ObnArgumentTransformation(typeof(Datastore), typeof(DatastoreCluster), Critical = true)]
      [ValidateNotNullOrEmpty]
      [Parameter(ValueFromPipeline = true, ParameterSetName = "Default")]
      [Parameter(ValueFromPipeline = true, ParameterSetName = "SecondaryParameterSet")]
      public StorageResource[] Datastore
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

      /// <summary>
      /// State of ESX hosts
      /// </summary>
      [Parameter(ParameterSetName = "Default")]
      public VMHostState[] State
      {
         get
         {
            return this._state;
         }
         set
         {
            this._state = value;
         }
      }

      /// <summary>
      /// Folder, cluster, datacenter where the caller is searching for the hosts
      /// </summary>
      [ProviderContext(SearchUp = false)]
      [ObnArgumentTransformation(typeof(Folder), typeof(Cluster), typeof(Datacenter), Critical= true)]
      [Parameter(Mandatory = false, ValueFromPipeline = true, ParameterSetName = "Default")]
      [Parameter(Mandatory = false, ValueFromPipeline = true, ParameterSetName = "SecondaryParameterSet")]
      [ViParameter(Mandatory = false)]
      public VIContainer[] Location
      {
         get
         {
            // Stored in the base class's container field, and read back through this property when
            // the object list is built.
            return _containers;
         }
         set
         {
            _containers = value;
         }
      }

      /// <summary>
      /// Distributed switch with which the hosts are associated
      /// </summary>
      [ObnArgumentTransformation(typeof(DistributedSwitch), Critical = true)]
      [ValidateNotNullOrEmpty]
      [Parameter(ValueFromPipeline = true, ParameterSetName = VDS_PARAMSET_NAME)]
      public DistributedSwitch[] DistributedSwitch
      {
         get
         {
            return _distributedSwitch;
         }
         set
         {
            _distributedSwitch = value;
         }
      }

      /// <summary>
      /// Select Host by Tag
      /// </summary>
      [Parameter(ParameterSetName = SECONDARY_PARAMSET_NAME)]
      [Parameter(ParameterSetName = VDS_PARAMSET_NAME)]
      [Parameter(ParameterSetName = "Default")]
      [ObnArgumentTransformation(typeof(Tag), Critical = true)]
      public Tag[] Tag { get; set; }

      /// <summary>
      /// Determines connection to use
      /// </summary>
      [Parameter(ParameterSetName = "ById", Mandatory = false)]
      [Parameter(ParameterSetName = "SecondaryParameterSet")]
      [Parameter(ParameterSetName = "Default")]
      [Parameter(ParameterSetName = "DistributedSwitch")]
      [ObnArgumentTransformation(typeof(VIServer), Critical = true)]
      public override VIServer[] Server { get; set; }

      #endregion

      #region ContainerCmdlet overrides

      protected override IEnumerable<Type> ValidLocationTypes
      {
         get
         {
            // Matches the types accepted by the Location argument transformation: folder, cluster
            // and datacenter.
            return new Type[] { typeof(Folder), typeof(Cluster), typeof(Datacenter) };
         }
      }

      protected override Type[] AffectedObjectTypes
      {
         // Returning null declares no affected object types for this read-only cmdlet.
         get { return null; }
      }

      #endregion

      #region input parameters
      /// <summary>
      /// Mandatory only in its own parameter set, which ProcessRecordErrorHandled serves without
      /// creating a worker.
      /// </summary>
      [Parameter(Mandatory = true, Position = 0, ValueFromPipeline = true, ParameterSetName = RELATED_OBJECT_PARAMETER_SET)]
      public VMHostRelatedObjectBase[] RelatedObject
      {
         get;
         set;
      }
      #endregion

      #region constructor
      public GetVMHost()
      {
         // The operation name is loaded from resources under a fixed key.
         _opName = ResourceHelper.ResourceService.GetString("Core_GetVmHost_Ctor_OperationName");
      }
      #endregion

      #region overrides
      /// <summary>
      /// The related-object set converts each input to hosts directly; every other set falls
      /// through to base processing.
      /// </summary>
      protected override void ProcessRecordErrorHandled()
      {            
         if (ParameterSetName == RELATED_OBJECT_PARAMETER_SET)
         {
             // Inputs that are not a VMHostRelatedObject are skipped without an error.
             foreach (object relatedObject in RelatedObject)
            {
               // related objects are expected to be of type VMHostRelatedObject.
               VMHostRelatedObject vmHostRelatedObject = relatedObject as VMHostRelatedObject;

               if (vmHostRelatedObject != null)
               {
                  // The try covers the whole enumeration. A VimException stops output for the
                  // current related object and is passed to the error service, and the loop then
                  // moves on to the next input.
                  try
                  {
                     foreach (VMHost vmHost in vmHostRelatedObject.ToVMHost())
                     {
                        WriteObject(vmHost);
                     }
                  }
                  catch (EvteTo.VimAutomation.Sdk.Types.V1.ErrorHandling.VimException.VimException ex)
                  {
                     EvteTo.VimAutomation.Sdk.Interop.V1.CoreServiceFactory.CoreService.ErrorService.ProcessError(ex);
                  }
               }
            }
         }
         else
         {
            // The other parameter sets use base processing.
            base.ProcessRecordErrorHandled();
         }
      }

      /// <summary>
      /// Interface method implementation
      /// </summary>
      /// <param name="client">returned by the framework</param>
      /// <param name="refs">contains the list of objects on which the cmdlet is getting invoked.</param>
      protected override List<TaskInterop> DoWork(VIAutomation client, List<VIObjectCoreInterop> refs)
      {
         // This two-argument overload should never be reached for this cmdlet, and any call to it
         // throws.
         throw new NotImplementedException("The cmdlet logic is implemented in GetVMHostWorker class");
      }


      #endregion
      #region ParallelConnectionExecutor members
      public CmdletWorker CreateWorker(ThreadSafeList outputSink, string connectionId, List<EvteTo.VimAutomation.Sdk.Interop.V1.VIObjectCoreInterop> moList)
      {
         // The generic object list is downcast to the ViCore interop element type. Every worker
         // receives the same name, id, recursion and state values, and only the connection and
         // object list differ.
         return new GetVMHostWorker(
            outputSink,
            connectionId,
            CommonUtil.DowncastList<EvteTo.VimAutomation.Sdk.Interop.V1.VIObjectCoreInterop, VIObjectCoreInterop>(moList),
            _name,
            _id,
            _noRecursion,
            _state);
      }

      public void WriteOutput(object obj)
      {
         // Lets the worker send results through this cmdlet's WriteObject.
         WriteObject(obj);
      }
      #endregion
   }

   /// <summary>
   /// Runs the host query for a single connection with filters fixed at construction; the fields
   /// are readonly and set only by the constructor.
   /// </summary>
   public class GetVMHostWorker : ViCore.Util10Ps.BaseCmdlet.CmdletWorker
   {
      private readonly string[] _name;
      private readonly string[] _id;
      private readonly bool _noRecursion;
      private readonly VMHostState[] _state;
      public GetVMHostWorker(
         ThreadSafeList outputSink,
         string connectionId,
         List<VIObjectCoreInterop> moList,
         string[] name,
         string[] id,
         bool noRecursion,
         VMHostState[] state
         )
         : base(outputSink, connectionId, moList)
      {
         // Arrays are stored by reference, as passed in.
         _name = name;
         _state = state;
         _id = id;
         _noRecursion = noRecursion;
      }

      /// <summary>
      /// Actual method that invokes the webservice call from backend
      /// </summary>
      /// <returns>null, since the cmdlet is blocking</returns>
      protected override List<TaskInterop> DoWork(List<VIObjectCoreInterop> moList)
      {
         // Splits the incoming objects into typed filter lists; distributed switches are added to
         // the container list, so they scope the search like a location.
         List<EvteTo.VimAutomation.Sdk.Types.V1.VIObject> containers = new List<EvteTo.VimAutomation.Sdk.Types.V1.VIObject>();
         List<VirtualMachine> vms = new List<VirtualMachine>();
         List<ResourcePool> resPool = new List<ResourcePool>();
         List<StorageResource> datastores = new List<StorageResource>();
         List<Tag> tags = new List<Tag>();


         if (moList != null)
         {
            foreach (var obj in moList)
            {
               // The type checks run in this order, so an object matching several types lands only
               // in the first matching list. Objects that match none of the types are dropped.
               if (obj is ResourcePool)
               {
                  resPool.Add((ResourcePool)obj);
               }
               else if (obj is VirtualMachine)
               {
                  vms.Add((VirtualMachine)obj);
               }
               else if (obj is VIContainer)
               {
                  containers.Add((VIContainer)obj);
               }
               else if (obj is StorageResource)
               {
                  datastores.Add((StorageResource)obj);
               }
               else if (obj is DistributedSwitch)
               {
                  containers.Add((DistributedSwitch)obj);
               }
               else if (obj is Tag)
               {
                  tags.Add((Tag)obj);
               }
            }
         }

         // Empty lists become null, so the service gets null rather than an empty array for these
         // three filters; containers and tags are passed as lists even when empty.
         ResourcePool[] resPoolArray = resPool.Count == 0 ? null : resPool.ToArray();
         VirtualMachine[] vmsArray = vms.Count == 0 ? null : vms.ToArray();
         StorageResource[] datastoreArray = datastores.Count == 0 ? null : datastores.ToArray();

         IEnumerable<VMHostInterop> hosts;

         // When ids are present, only they are used, and the name, location, recursion, state,
         // pool, VM, datastore and tag filters are all ignored.
         if (!CommonUtil.IsEmpty(_id))
         {
            // Enumeration happens inside the using block, so ManagedObjectNotFound errors raised
            // while the stream is read are handled under this collecting callback.
            using(new ErrorCallbackScope(new StandardErrorCallback().SetCollectedType(typeof(ManagedObjectNotFound))))
            {
               // Only the id argument is set, with the recursion flag true and every other filter
               // null.
               hosts = Client.InventoryService.GetVMHostStream(_id, null, null, true, null, null, null, null);
               foreach (VMHostInterop h in hosts)
               {
                  WriteOutput(h);
               }
            }
         }
         else
         {
            // The recursion flag is the inverse of NoRecursion; for example, passing -NoRecursion
            // gives false and limits the search to the direct contents of the containers.
            hosts = Client.InventoryService.GetVMHostStream(
                  _name,
                  containers.ConvertToVersion<VIObjectInterop>(),
                  !_noRecursion,
                  datastoreArray.ConvertToVersion<StorageResourceInterop>(),
                  _state,
                  resPoolArray.ConvertToVersion<ResourcePoolInterop>(),
                  vmsArray.ConvertToVersion<VirtualMachineInterop>(),
                  tags.ConvertToVersion<TagInterop>());

            foreach (VMHostInterop host in hosts)
            {
               WriteOutput(host);
            }
         }

         // Null means there are no tasks to track, because hosts are written out as the stream is
         // read.
         return null;
      }

   }
}
