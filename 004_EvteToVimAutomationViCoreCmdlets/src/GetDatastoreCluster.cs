using System;
using System.Collections.Generic;
using System.Linq;
using System.Management.Automation;
using EvteTo.VimAutomation.Sdk.Types.V1;
using EvteTo.VimAutomation.Sdk.Types.V1.ErrorHandling.VimException;
using EvteTo.VimAutomation.Sdk.Util10;
using EvteTo.VimAutomation.Sdk.Util10Ps.BaseCmdlet;
using EvteTo.VimAutomation.ViCore.Types.V1;
using EvteTo.VimAutomation.ViCore.Types.V1.DatastoreManagement;
using EvteTo.VimAutomation.ViCore.Types.V1.ErrorHandling;
using EvteTo.VimAutomation.ViCore.Types.V1.Inventory;
using EvteTo.VimAutomation.ViCore.Types.V1.RelatedObject;
using EvteTo.VimAutomation.ViCore.Types.V1.Tagging;
using EvteTo.VimAutomation.ViCore.Cmdlets.Resources;
using EvteTo.VimAutomation.Sdk.Interop;
using EvteTo.VimAutomation.Sdk.Interop.V1;
using EvteTo.VimAutomation.ViCore.Interop.V1;
using EvteTo.VimAutomation.ViCore.Interop.V1.Tagging;
using EvteTo.VimAutomation.ViCore.Interop.V1.Service;
using DatastoreClusterInterop = EvteTo.VimAutomation.ViCore.Interop.V1.DatastoreManagement.DatastoreClusterInterop;
using DatastoreCluster = EvteTo.VimAutomation.ViCore.Types.V1.DatastoreManagement.DatastoreCluster;
using VIObjectCoreInterop = EvteTo.VimAutomation.ViCore.Interop.V1.VIObjectCoreInterop;
using VIObjectInterop = EvteTo.VimAutomation.ViCore.Interop.V1.VIObjectInterop;
using TaskInterop = EvteTo.VimAutomation.ViCore.Interop.V1.Task.TaskInterop;
using BaseCmdlet = EvteTo.VimAutomation.ViCore.Util10Ps.BaseCmdlet.BaseCmdlet;
using EvteTo.VimAutomation.ViCore.Util10Ps.BaseCmdlet;

namespace EvteTo.VimAutomation.ViCore.Cmdlets.Commands
{
   [Cmdlet(VerbsCommon.Get, "DatastoreCluster", DefaultParameterSetName = DEFAULT_PARAMETER_SET, ConfirmImpact = ConfirmImpact.None)]
   [OutputType(new Type[] { typeof(DatastoreCluster) })]
   public class GetDatastoreCluster :
      BaseCmdlet, ParallelConnectionExecutor
   {
      protected const string DEFAULT_PARAMETER_SET = "Default";
      private const string RELATED_OBJECT_PARAMETER_SET = "RelatedObject";

      private string[] _id;
      private string[] _name;
      private VIContainer[] _location;
      private VirtualMachine[] _vm;
      private Template[] _template;
      private Datastore[] _datastore;
      private VIServer[] _server;

      /// <summary>
      /// The id of the datastore cluster to be retrieved
      /// </summary>
      [Parameter(ParameterSetName = DEFAULT_PARAMETER_SET)]
      [ValidateNotNullOrEmpty]
      public string[] Id
      {
         get { return _id; }
         set { _id = value; }
      }

      /// <summary>
      /// The name of the datastore cluster to be retrieved
      /// </summary>
      [Parameter(Position = 0, ParameterSetName = DEFAULT_PARAMETER_SET)]
      [ValidateNotNullOrEmpty]
      public string[] Name
      {
         get { return _name; }
         set { _name = value; }
      }

      /// <summary>
      /// The inventory location to search for the datastore clusters. Only folders and datacenters are allowed. 
      /// Accepts values from the pipeline.
      /// </summary>
      [ObnArgumentTransformation(new Type[] { typeof(Folder), typeof(Datacenter) }, Critical = true)]
      [Parameter(ValueFromPipeline = true, ParameterSetName = DEFAULT_PARAMETER_SET)]
      [ValidateNotNullOrEmpty]
      public VIContainer[] Location
      {
         get { return _location; }
         set { _location = value; }
      }

      /// <summary>
      /// The virtual machine for which the cmdlet would look for its containing datastore cluster. 
      /// Accepts values from the pipeline.
      /// </summary>
      [ObnArgumentTransformation(new Type[] { typeof(VirtualMachine) }, Critical = true)]
      [Parameter(ValueFromPipeline = true, ParameterSetName = DEFAULT_PARAMETER_SET)]
      [ValidateNotNullOrEmpty]
      public VirtualMachine[] VM
      {
         get { return _vm; }
         set { _vm = value; }
      }

      /// <summary>
      /// The template for which the cmdlet would look for its containing datastore cluster. 
      /// Accepts values from the pipeline.
      /// </summary>
      [ValidateNotNullOrEmpty]
      [ObnArgumentTransformation(new Type[] { typeof(Template) }, Critical = true)]
      [Parameter(ValueFromPipeline = true, ParameterSetName = DEFAULT_PARAMETER_SET)]
      public Template[] Template
      {
         get { return _template; }
         set { _template = value; }
      }

      /// <summary>
      /// The datastore for which the cmdlet would look for its containing datastore cluster. 
      /// Accepts values from the pipeline.
      /// </summary>
      [ObnArgumentTransformation(new Type[] { typeof(Datastore) }, Critical = true)]
      [Parameter(ValueFromPipeline = true, ParameterSetName = DEFAULT_PARAMETER_SET)]
      [ValidateNotNullOrEmpty]
      public Datastore[] Datastore
      {
         get { return _datastore; }
         set { _datastore = value; }
      }

      /// <summary>
      /// The tag that datastore cluster should be assigned with
      /// </summary>
      [ObnArgumentTransformation(new Type[] { typeof(Tag) }, Critical = true)]
      [Parameter(ParameterSetName = DEFAULT_PARAMETER_SET)]
      [ValidateNotNullOrEmpty]
      public Tag[] Tag { get; set; }

      /// <summary>
      /// The related object to be used to retrieve related datastore clusters
      /// </summary>
      [Parameter(ParameterSetName = RELATED_OBJECT_PARAMETER_SET, Position = 0, Mandatory = true, ValueFromPipeline = true)]
      public DatastoreClusterRelatedObjectBase[] RelatedObject { get; set; }

      /// <summary>
      /// Specify the vCenter Servers on which you want to run the cmdlet. 
      /// </summary>
      [ObnArgumentTransformation(new Type[] { typeof(VIServer) }, Critical = true)]
      [Parameter(ParameterSetName = DEFAULT_PARAMETER_SET)]
      public VIServer[] Server
      {
         get { return _server; }
         set { _server = value; }
      }

      public override List<VIConnection> ConnectionListFromParameter
      {
         get { return GetConnectionListFromParameter(Server); }
      }

      // Collects every scope parameter into one list; tags travel in this list too and are
      // separated again in the worker. The parameter names are joined with ", " for messages, e.g.
      // "VM, Tag".
      protected override void GetMoListFromCmdletParameter(out IList<Sdk.Interop.V1.VIObjectCoreInterop> moList, out string parameterName, out bool isServerParameterObnOnly)
      {
         List<VIObjectCore> scopeMoList = new List<VIObjectCore>();
         parameterName = "";

         if (Location != null)
         {
            scopeMoList.AddRange(Location);
            parameterName += "Location" + ", ";
         }

         if (VM != null)
         {
            scopeMoList.AddRange(VM);
            parameterName += "VM" + ", ";
         }

         if (Template != null)
         {
            scopeMoList.AddRange(Template);
            parameterName += "Template" + ", ";
         }

         if (Datastore != null)
         {
            scopeMoList.AddRange(Datastore);
            parameterName += "Datastore" + ", ";
         }
         
         if (Tag != null)
         {
            scopeMoList.AddRange(Tag);
            parameterName += "Tag" + ", ";
         }

         if (parameterName.Length > 0)
         {
            parameterName = parameterName.TrimEnd(new char[] { ',', ' ' });
         }

         // A null moList, not an empty one, signals that no scope was given; the worker relies on
         // this to choose the unscoped listing.
         if (scopeMoList.Count > 0)
         {
            moList = MoHelper.ConvertToVersion<Sdk.Interop.V1.VIObjectCoreInterop>(scopeMoList);
         }
         else
         {
            moList = null;
         }

         isServerParameterObnOnly = false;
      }

      protected override Type[] AffectedObjectTypes
      {
         get
         {
            return null;
         }
      }

      protected override bool TryValidateParameterListEx_OnProcessRecord()
      {
         if (!CommonUtil.IsEmpty(_location))
         {
            List<VIContainer> validatedList = new List<VIContainer>();
            foreach (VIContainer vic in _location)
            {
               // Entries that are neither Folder nor Datacenter are reported as non-terminating
               // errors and dropped, so valid entries in the same list are still searched.
               if ((!(vic is Folder)) &&
                    (!(vic is Datacenter)))
               {
                  InvalidArgument error = new InvalidArgument(
                     "Core_GetDatastoreCluster_TryValidateParameterList_OnProcessRecord_InvalidLocation", 
                     Sdk.Types.V1.ErrorHandling.VimException.ErrorCategory.InvalidArgument,
                     Strings.Core_GetDatastoreCluster_TryValidateParameterList_OnProcessRecord_InvalidLocation,
                     VimExceptionSeverity.SEVERITY_ERROR_NOT_RECOVERABLE,
                     vic);
                  _messageHelper.WriteNonTerminatingError(error);
               }
               else
               {
                  validatedList.Add(vic);
               }
            }
            // If every Location entry was rejected, the run stops with a binding error rather than
            // falling through to an unscoped search that would return all clusters.
            if (CommonUtil.IsEmpty(validatedList))
            {
               throw new ParameterBindingException("Location cannot be empty.");
            }

            // Replaces the bound value so later steps only see the validated folders and
            // datacenters.
            _location = validatedList.ToArray();
         }
         return true;
      }

      protected override void ProcessRecordErrorHandled()
      {
         // Related objects are resolved directly here, bypassing the per-connection worker path
         // used by the default parameter set.
         if (ParameterSetName == RELATED_OBJECT_PARAMETER_SET)
         {
            foreach (DatastoreClusterRelatedObjectBase relatedObject in RelatedObject)
            {
               // Only DatastoreClusterRelatedObject entries are resolved; other subclasses of the
               // base type are skipped without output or error.
               DatastoreClusterRelatedObject spbmRelatedObject = relatedObject as DatastoreClusterRelatedObject;
               if (spbmRelatedObject != null)
               {
                  try
                  { 
                     foreach (DatastoreCluster datastoreCluster in spbmRelatedObject.ToDatastoreCluster())
                     {
                        WriteObject(datastoreCluster);
                     }
                  }
                  catch (Sdk.Types.V1.ErrorHandling.VimException.VimException vimException)
                  {
                     CoreServiceFactory.CoreService.ErrorService.ProcessError(vimException);
                  }
               }
            }
         } 
         else
         {
         base.ProcessRecordErrorHandled();
      }
      }

      protected override List<TaskInterop> DoWork(VIAutomation client, List<VIObjectCoreInterop> refs)
      {
         // Per-connection work is done by GetDatastoreClusterWorker created through CreateWorker,
         // so this override is not expected to run.
         throw new NotImplementedException("The cmdlet logic is implemented in GetDatastoreClusterWorker class");
      }

      // Runs once after all input, so names or Ids matched on any connection or pipeline record
      // are not reported as missing.
      protected override void EndProcessingErrorHandled()
      {
         // Check all WithName() specified values are found
         _outputHelper.ReportErrorIfNotFound(Name, null);

         // Check all Id values are there
         _outputHelper.ReportErrorIfNotFound(Id, typeof(VIObject).GetProperty("Id"));

         base.EndProcessingErrorHandled();
      }

      #region ParallelConnectionExecutor Members

      public Sdk.Util10Ps.BaseCmdlet.CmdletWorker CreateWorker(ThreadSafeList outputSink, string connectionId, List<Sdk.Interop.V1.VIObjectCoreInterop> moList)
      {
         // The worker receives only Id and Name; scope parameters reach it through moList, already
         // split per connection.
         return new GetDatastoreClusterWorker(outputSink, connectionId, CommonUtil.DowncastList<Sdk.Interop.V1.VIObjectCoreInterop, VIObjectCoreInterop>(moList), _id, _name);
      }

      public void WriteOutput(object obj)
      {  
         WriteObject(obj);
      }

      #endregion
   }

   /// <summary>
   /// Executes the search for a single connection and writes results into the shared thread-safe
   /// output sink.
   /// </summary>
   public class GetDatastoreClusterWorker : ViCore.Util10Ps.BaseCmdlet.CmdletWorker
   {
      private readonly string[] _id;
      private readonly string[] _name;
      
      public GetDatastoreClusterWorker(ThreadSafeList outputSink, string connectionId, List<VIObjectCoreInterop> moList, string[] id, string[] name)
         : base(outputSink, connectionId, moList)
      {
         _id = id;
         _name = name;
      }

      protected override List<TaskInterop> DoWork(List<VIObjectCoreInterop> moList)
      {
         try
         {
            // Id lookup runs first and is independent of scope; Name is passed along so the stream
            // can narrow by both, and missing Ids are collected as ManagedObjectNotFound instead
            // of being raised here.
            if (!CommonUtil.IsEmpty(_id))
            {
               using (
                  var errorCb =
                     new Sdk.Util10.ErrorHandling.ErrorCallbackScope(
                        new Sdk.Util10.ErrorHandling.StandardErrorCallback(null).SetCollectedType(
                           typeof(ManagedObjectNotFound))))
               {
                  var datastoreClusters =
                     Client.StorageService.GetDatastoreClusterStream(_id, _name);

                  foreach (DatastoreClusterInterop datastoreCluster in datastoreClusters)
                  {
                     WriteOutput(datastoreCluster);
                  }
               }
            }
         }
         catch (Sdk.Types.V1.ErrorHandling.VimException.VimException vimException)
         {
            CoreServiceFactory.CoreService.ErrorService.ProcessError(vimException);
         }
       
         try
         {
            // When Id was given and no scope objects exist, the Id lookup above is the whole
            // result, so the unscoped listing below is skipped to avoid returning every cluster.
            if (CommonUtil.IsEmpty(moList) && !CommonUtil.IsEmpty(_id))
            {
               return null;
            }

            //Called from a Location|VM|Template param. Get datastore clusters that are related to the preselected objects
            if (moList != null)
            {
               List<VIObjectInterop> relatedObjectList = new List<VIObjectInterop>();
               List<TagInterop> tagList = new List<TagInterop>();

               // Create Array of scopes(Location, VM, Template, Datastore) and Tags
               foreach (VIObjectInterop obj in moList)
               {
                  // If the specified Object(VM, Template, Datastore, Location or Tag) is a tag
                  // put it in a separate array structure in order
                  // to apply the tag related functionality.
                  if (obj is TagInterop)
                  {
                     tagList.Add((TagInterop)obj);
                  }
                  else
                  {
                     relatedObjectList.Add(obj);
                  }
               }
               // Filter(If -Tag is specified) the DatastoreClusters relatedTo the specified scope(Location, VM, Template, Datastore) and get the stream of DatastoreClusters
               var datastoreClusterQuery = relatedObjectList.Count == 0
                  ? Client.StorageService.GetDatastoreClusterStream((VIObjectInterop[])null, _name)
                  : GetDatastoreClusterStream(relatedObjectList, _name);
               var filteredDatastoreClusterQuery =
                  Client.InventoryService.TaggingService.FilterStreamByTag(datastoreClusterQuery,
                     tagList);
               // Write the output
               foreach (var datastoreCluster in filteredDatastoreClusterQuery)
               {
                  WriteOutput(datastoreCluster);
               }
            }
            // If the cmdlet doesn't have specified Location, VM, Template nor Datastore Values and Tag values
            // Get All Datastore clusters(From Connected[-DatastoreClusters] connection or all connections.
            else
            {
               // Create Stream
               var datastoreClusterStream = Client.StorageService.GetDatastoreClusterStream((VIObjectInterop[])null, _name); 
               foreach (var datastoreCluster in datastoreClusterStream)
               {
                  WriteOutput(datastoreCluster);
               }
            }
         }
         catch (Sdk.Types.V1.ErrorHandling.VimException.VimException vimException)
         {
            CoreServiceFactory.CoreService.ErrorService.ProcessError(vimException);
         }
         return null;
      }

      /// <summary>
      /// Generates an Enumerable of datastore Types (DatastoreCluster) that match the relatedObject criteria
      /// </summary>
      /// <param name="relatedObjectList">List of Inventory entities the datastoreCluster are searched in</param>
      /// <param name="name">Array of names of the datastoreCluster</param>
      /// <returns>Enumerable of DatastoreClusters that match the relatedObject criteria</returns>
      private IEnumerable<DatastoreClusterInterop> GetDatastoreClusterStream(List<VIObjectInterop> relatedObjectList, string[] name)
      {
         // Each scope object is queried on its own and wrapped in an ErrorHandledStream, so a
         // failure on one object does not end the enumeration for the others. A cluster reachable
         // from two scope objects can be yielded twice.
         foreach (VIObjectInterop related in relatedObjectList)
         {
            var results = new Sdk.Util10.ErrorHandling.ErrorHandledStream<DatastoreClusterInterop>(Client.StorageService.GetDatastoreClusterStream(new VIObjectInterop[] { related }, name));
            foreach (DatastoreClusterInterop item in results)
            {
               yield return item;
            }
         }
      }
   }
}
