/*
 * Defines PowerShell cmdlets that read tags, tag categories and tag assignments, and that create
 * or remove tag assignments. The three Get cmdlets implement ParallelConnectionExecutor, so their
 * own DoWork throws. For each connection id, CreateWorker first checks that the server behind that
 * connection supports tagging, then builds a worker holding the cmdlet's filter parameters. The
 * worker's DoWork queries its client's TaggingService and hands the results to WriteOutput.
 * New-TagAssignment and Remove-TagAssignment instead do their work directly in DoWork: they loop
 * over the converted object list, ask ShouldProcess for each object, and pass any VimException to
 * the error service so that one failed object does not end the loop.
 */
using System;
using System.Collections.Generic;
using System.Collections;
using System.Diagnostics;
using System.Linq;
using System.Management.Automation;
using System.Runtime.CompilerServices;
using EvteTo.VimAutomation.Sdk.Interop.V1;
using EvteTo.VimAutomation.Sdk.Types.V1;
using EvteTo.VimAutomation.Sdk.Types.V1.ErrorHandling;
using EvteTo.VimAutomation.Sdk.Types.V1.ErrorHandling.VimException;
using EvteTo.VimAutomation.Sdk.Util10;
using EvteTo.VimAutomation.ViCore.Interop;
using EvteTo.VimAutomation.ViCore.Interop.V1;
using EvteTo.VimAutomation.ViCore.Interop.V1.Task;
using EvteTo.VimAutomation.ViCore.Types.V1;
using EvteTo.VimAutomation.ViCore.Types.V1.Inventory;
using EvteTo.VimAutomation.ViCore.Types.V1.DatastoreManagement;
using EvteTo.VimAutomation.ViCore.Types.V1.Host.Networking;
using EvteTo.VimAutomation.ViCore.Types.V1.Tagging;
using EvteTo.VimAutomation.ViCore.Interop.V1.Tagging;
using EvteTo.VimAutomation.ViCore.Cmdlets.Commands;
using EvteTo.VimAutomation.Sdk.Util10.ErrorHandling;
using EvteTo.VimAutomation.Sdk.Util10Ps.BaseCmdlet;
using EvteTo.VimAutomation.ViCore.Util10;
using SdkVIObjectCoreInterop = EvteTo.VimAutomation.Sdk.Interop.V1.VIObjectCoreInterop;
using VIObjectCoreInterop = EvteTo.VimAutomation.ViCore.Interop.V1.VIObjectCoreInterop;
using SdkCmdletWorker = EvteTo.VimAutomation.Sdk.Util10Ps.BaseCmdlet.CmdletWorker;
using CmdletWorker = EvteTo.VimAutomation.ViCore.Util10Ps.BaseCmdlet.CmdletWorker;
using BaseCmdlet = EvteTo.VimAutomation.ViCore.Util10Ps.BaseCmdlet.BaseCmdlet;

namespace EvteTo.VimAutomation.ViCore.Cmdlets.Commands.Tagging
{
   /// <summary>
   /// Returns the tag assignments of the Entity objects, optionally narrowed by Category, through
   /// one GetTagAssignmentWorker per connection.
   /// </summary>
   [Cmdlet("Get", "TagAssignment", ConfirmImpact = ConfirmImpact.None)]
   [OutputType(typeof(TagAssignment))]
   public class GetTagAssignment : TaggingBaseCmdlet, ParallelConnectionExecutor
   {
      #region parameters

      /// <summary>
      /// Entity takes pipeline input, and its arguments are transformed against the listed
      /// inventory types. Whether it is empty decides which validation runs in
      /// TryValidateParameterListEx_OnProcessRecord.
      /// </summary>
      [Parameter(Position = 0, ValueFromPipeline = true)]
      [ObnArgumentTransformation(typeof(VirtualMachine),
                                 typeof(VMHost),
                                 typeof(VApp),
                                 typeof(Datacenter),
                                 typeof(Folder),
                                 typeof(ResourcePool),
                                 typeof(Cluster),
                                 typeof(Datastore),
                                 typeof(DatastoreCluster),
                                 typeof(VirtualPortGroup),
                                 typeof(DistributedSwitch),
                                 typeof(DistributedPortGroup),
                                 Critical = true)]
      public VIObjectCore[] Entity { get; set; }

      [Parameter]
      [ObnArgumentTransformation(typeof(TagCategory), Critical = true)]
      public TagCategory[] Category { get; set; }

      [ObnArgumentTransformation(typeof(VIServer), Critical = true)]
      [Parameter]
      public VIServer[] Server { get; set; }
      #endregion

      #region constructors

      public GetTagAssignment()
      {
         _opName = Cmdlets.Resources.Strings.ViCore_GetTagAssignment_OperationName;
      }

      #endregion

      #region BaseCmdlet overrides

      /// <summary>
      /// The connection list is validated here only when CommonUtil.IsEmpty reports Entity as
      /// empty. When entities are given, GetMoListFromCmdletParameter supplies them as the object
      /// list instead.
      /// </summary>
      protected override bool TryValidateParameterListEx_OnProcessRecord()
      {
         if (CommonUtil.IsEmpty(Entity))
         {
            ValidateConnectionList();
         }

         return base.TryValidateParameterListEx_OnProcessRecord();
      }

      /// <summary>
      /// Returning null here is shared by every cmdlet in this file.
      /// </summary>
      protected override Type[] AffectedObjectTypes
      {
         get { return null; }
      }

      /// <summary>
      /// Hands Entity, converted to the Sdk interop version, to the base class as the object list.
      /// "Entity" names the parameter the objects came from, and isServerParameterObnOnly is set to
      /// true.
      /// </summary>
      protected override void GetMoListFromCmdletParameter(out IList<SdkVIObjectCoreInterop> moList,
                                                           out string parameterName,
                                                           out bool isServerParameterObnOnly)
      {
         moList = MoHelper.ConvertToVersion<SdkVIObjectCoreInterop>(Entity);
         parameterName = "Entity";
         isServerParameterObnOnly = true;
      }

      /// <summary>
      /// The work runs through CreateWorker and GetTagAssignmentWorker.DoWork, so this override is
      /// not meant to be reached.
      /// </summary>
      protected override List<TaskInterop> DoWork(VIAutomation client, List<VIObjectCoreInterop> moList)
      {
         throw new NotImplementedException("The cmdlet logic is implemented in GetTagAssignmentWorker class");
      }

      #endregion BaseCmdlet overrides

      #region ParallelConnectionExecutor implementation

      /// <summary>
      /// Looks up the client for connectionId and checks tagging support before the worker exists,
      /// so a server without tagging fails before any query is sent. The object list is downcast
      /// from the Sdk to the ViCore interop type, and Category is passed to the worker unchanged.
      /// </summary>
      public SdkCmdletWorker CreateWorker(ThreadSafeList outputSink,
                                          string connectionId,
                                          List<SdkVIObjectCoreInterop> moList)
      {
         SharedParameterHelper.TryValidateServerSupportsTagging(
            ViCoreServiceFactory.ViCoreService.ClientManager.GetClientByConnectionId(connectionId));
         return new GetTagAssignmentWorker(outputSink, connectionId, moList.DowncastList<SdkVIObjectCoreInterop, VIObjectCoreInterop>(), Category);
      }

      /// <summary>
      /// Forwards a single object to the PowerShell pipeline through WriteObject.
      /// </summary>
      public void WriteOutput(object obj)
      {
         WriteObject(obj);
      }

      #endregion ParallelConnectionExecutor implementation
   }

   public class GetTagAssignmentWorker : CmdletWorker
   {
      /// <summary>
      /// Category filter exactly as the user gave it; null means no category was supplied.
      /// </summary>
      private readonly TagCategory[] _category;

      public GetTagAssignmentWorker(ThreadSafeList outputSink,
                                    string connectionId,
                                    List<VIObjectCoreInterop> moList,
                                    TagCategory[] category)
         : base(outputSink, connectionId, moList)
      {
         _category = category;
      }

      /// <summary>
      /// NullToDefault guards against a null object list before ToArray. A null _category gives a
      /// null categoryArray rather than an empty one, so GetTagAssignment receives no category
      /// filter. The results are written with WriteOutput, and null is returned because no server
      /// tasks are produced.
      /// </summary>
      protected override List<TaskInterop> DoWork(List<VIObjectCoreInterop> moList)
      {
         var moListArray = moList.NullToDefault().ToArray();
         var categoryArray = _category != null ? MoHelper.ConvertToVersion<TagCategoryInterop>(_category).ToArray() : null;

         var tagAssignments = Client.InventoryService.TaggingService.GetTagAssignment(moListArray, categoryArray);

         WriteOutput(tagAssignments, true);

         return null;
      }
   }

   /// <summary>
   /// Two parameter sets: Default, which filters by Name and Category, and ById, which looks tags
   /// up by Id.
   /// </summary>
   [Cmdlet("Get", "Tag", DefaultParameterSetName = DEFAULT_PARAMETER_SET, ConfirmImpact = ConfirmImpact.None)]
   [OutputType(typeof(Tag))]
   public class GetTag : TaggingBaseCmdlet, ParallelConnectionExecutor
   {
      #region parameters

      protected const string DEFAULT_PARAMETER_SET = "Default";
      protected const string ID_PARAMETER_SET = "ById";

      /// <summary>
      /// Name is positional and rejected when null or empty, but it is optional, so omitting it
      /// leaves _name null in the worker.
      /// </summary>
      [Parameter(Position = 0, ParameterSetName = DEFAULT_PARAMETER_SET)]
      [ValidateNotNullOrEmpty]
      public string[] Name { get; set; }

      /// <summary>
      /// Category is the pipeline-bound parameter here and belongs only to the Default set, so it
      /// cannot be combined with Id.
      /// </summary>
      [Parameter(ParameterSetName = DEFAULT_PARAMETER_SET, ValueFromPipeline = true)]
      [ObnArgumentTransformation(typeof(TagCategory), Critical = true)]
      public TagCategory[] Category { get; set; }

      /// <summary>
      /// Id is mandatory in the ById set. Giving Id therefore selects that set and excludes Name
      /// and Category.
      /// </summary>
      [Parameter(ParameterSetName = ID_PARAMETER_SET, Mandatory = true)]
      public string[] Id { get; set; }

      /// <summary>
      /// Server carries no parameter set name, so it is available in both sets.
      /// </summary>
      [Parameter]
      [ObnArgumentTransformation(typeof(VIServer), Critical = true)]
      public VIServer[] Server { get; set; }

      #endregion

      #region ctors

      public GetTag()
      {
         _opName = Cmdlets.Resources.Strings.ViCore_GetTag_OperationName;
      }

      #endregion

      #region BaseCmdlet overrides

      /// <summary>
      /// Get-Tag has no entity parameter, so the connection list is validated on every record.
      /// </summary>
      protected override bool TryValidateParameterListEx_OnProcessRecord()
      {
         ValidateConnectionList();

         return base.TryValidateParameterListEx_OnProcessRecord();
      }

      protected override Type[] AffectedObjectTypes
      {
         get { return null; }
      }

      protected override List<TaskInterop> DoWork(VIAutomation client, List<VIObjectCoreInterop> moList)
      {
         throw new NotImplementedException("The cmdlet logic is implemented in GetTagWorker class");
      }

      /// <summary>
      /// Runs after all records are processed. Requested Ids are checked against the Id property of
      /// VIObject, while Names are passed with a null property.
      /// </summary>
      protected override void EndProcessingErrorHandled()
      {
         // If specific tags are requested, report error if we cannot find them
         _outputHelper.ReportErrorIfNotFound(Id, typeof (VIObject).GetProperty("Id"));
         _outputHelper.ReportErrorIfNotFound(Name, null);

         base.EndProcessingErrorHandled();
      }

      #endregion BaseCmdlet overrides

      #region ParallelConnectionExecutor implementation

      public SdkCmdletWorker CreateWorker(ThreadSafeList outputSink,
                                          string connectionId,
                                          List<SdkVIObjectCoreInterop> moList)
      {
         // Checks tagging support on the client for this connection before GetTagWorker is built.
         SharedParameterHelper.TryValidateServerSupportsTagging(
            ViCoreServiceFactory.ViCoreService.ClientManager.GetClientByConnectionId(connectionId));
         return new GetTagWorker(outputSink, connectionId, moList.DowncastList<SdkVIObjectCoreInterop, VIObjectCoreInterop>(), Name, Id, Category);
      }

      public void WriteOutput(object obj)
      {
         WriteObject(obj);
      }

      #endregion ParallelConnectionExecutor implementation
   }

   /// <summary>
   /// Fetches tags for one connection, either by Id or by Name and Category.
   /// </summary>
   public class GetTagWorker : CmdletWorker
   {
      private readonly string[] _name;
      private readonly string[] _id;
      private readonly TagCategory[] _category;

      public GetTagWorker(ThreadSafeList outputSink,
                          string connectionId,
                          List<VIObjectCoreInterop> moList,
                          string[] name,
                          string[] id,
                          TagCategory[] category)
         : base(outputSink, connectionId, moList)
      {
         _name = name;
         _id = id;
         _category = category;
      }

      /// <summary>
      /// categoryArray stays null when no Category was given, so GetTag receives no category
      /// filter.
      /// </summary>
      protected override List<TaskInterop> DoWork(List<VIObjectCoreInterop> moList)
      {
         var categoryArray = _category != null ? MoHelper.ConvertToVersion<TagCategoryInterop>(_category).ToArray() : null;

         IEnumerable<TagInterop> tags;

         // A non-empty _id takes precedence over _name and categoryArray. In practice the
         // parameter sets keep them from being set together.
         if(!CommonUtil.IsEmpty(_id))
         {
            // A StandardErrorCallback set to collect ManagedObjectNotFound is made current for the
            // lookup. Because the scope is disposed at the end of the using block, the setting
            // covers only GetTagById.
            using (new ErrorCallbackScope(new StandardErrorCallback().SetCollectedType(typeof(Types.V1.ErrorHandling.ManagedObjectNotFound))))
            {
               tags = Client.InventoryService.TaggingService.GetTagById(_id);
            }
         }
         else
         {
            // _name and categoryArray may each be null here, and both are passed through as they
            // are.
            tags = Client.InventoryService.TaggingService.GetTag(_name, categoryArray);
         }

         // The same output path is used whichever branch produced the tags.
         WriteOutput(tags, true);

         return null;
      }
   }

   /// <summary>
   /// Returns tag categories by Name or by Id through one GetTagCategoryWorker per connection. This
   /// cmdlet has no Category or Entity filter.
   /// </summary>
   [Cmdlet("Get", "TagCategory", DefaultParameterSetName = DEFAULT_PARAMETER_SET, ConfirmImpact = ConfirmImpact.None)]
   [OutputType(typeof(TagCategory))]
   public class GetTagCategory : TaggingBaseCmdlet, ParallelConnectionExecutor
   {
      #region parameters

      protected const string DEFAULT_PARAMETER_SET = "Default";
      protected const string ID_PARAMETER_SET = "ById";

      /// <summary>
      /// Name is positional and optional in the Default set. When it is omitted, _name stays null
      /// and GetCategory receives null.
      /// </summary>
      [Parameter(Position = 0, ParameterSetName = DEFAULT_PARAMETER_SET)]
      [ValidateNotNullOrEmpty]
      public string[] Name { get; set; }

      [Parameter(ParameterSetName = ID_PARAMETER_SET, Mandatory = true)]
      public string[] Id { get; set; }

      /// <summary>
      /// Unlike Get-Tag, Server is the pipeline-bound parameter here, and it belongs to both
      /// parameter sets.
      /// </summary>
      [Parameter(ValueFromPipeline = true)]
      [ObnArgumentTransformation(typeof(VIServer), Critical = true)]
      public VIServer[] Server { get; set; }

      #endregion

      #region ctors

      public GetTagCategory()
      {
         _opName = Cmdlets.Resources.Strings.ViCore_GetTagCategory_OperationName;
      }

      #endregion

      #region BaseCmdlet overrides

      /// <summary>
      /// There is no entity input, so the connection list is always validated before the base
      /// checks.
      /// </summary>
      protected override bool TryValidateParameterListEx_OnProcessRecord()
      {
         ValidateConnectionList();

         return base.TryValidateParameterListEx_OnProcessRecord();
      }

      protected override Type[] AffectedObjectTypes
      {
         get { return null; }
      }

      protected override List<TaskInterop> DoWork(VIAutomation client, List<VIObjectCoreInterop> moList)
      {
         throw new NotImplementedException("The cmdlet logic is implemented in GetTagCategoryWorker class");
      }

      /// <summary>
      /// Runs once after all records. Requested Ids are matched by the VIObject Id property and
      /// Names with a null property.
      /// </summary>
      protected override void EndProcessingErrorHandled()
      {
         // If specific categories are requested, report error if we cannot find them
         _outputHelper.ReportErrorIfNotFound(Id, typeof(VIObject).GetProperty("Id"));
         _outputHelper.ReportErrorIfNotFound(Name, null);

         base.EndProcessingErrorHandled();
      }

      #endregion BaseCmdlet overrides

      #region ParallelConnectionExecutor implementation

      /// <summary>
      /// The tagging support check runs against the client for this connection before any category
      /// query is made.
      /// </summary>
      public SdkCmdletWorker CreateWorker(ThreadSafeList outputSink,
                                          string connectionId,
                                          List<SdkVIObjectCoreInterop> moList)
      {
         SharedParameterHelper.TryValidateServerSupportsTagging(
            ViCoreServiceFactory.ViCoreService.ClientManager.GetClientByConnectionId(connectionId));

         return new GetTagCategoryWorker(outputSink, connectionId, moList.DowncastList<SdkVIObjectCoreInterop, VIObjectCoreInterop>(), Name, Id);
      }

      public void WriteOutput(object obj)
      {
         WriteObject(obj);
      }

      #endregion ParallelConnectionExecutor implementation
   }

   /// <summary>
   /// Fetches categories for one connection, either by Id or by Name.
   /// </summary>
   public class GetTagCategoryWorker : CmdletWorker
   {
      private readonly string[] _name;
      private readonly string[] _id;

      public GetTagCategoryWorker(ThreadSafeList outputSink, 
                                  string connectionId, 
                                  List<VIObjectCoreInterop> moList, 
                                  string[] name, 
                                  string[] id)
         : base(outputSink, connectionId,moList)
      {
         _name = name;
         _id = id;
      }

      /// <summary>
      /// A non-empty _id selects GetCategoryById, whose lookup runs inside an ErrorCallbackScope
      /// set to collect ManagedObjectNotFound. Otherwise GetCategory is called with _name, which
      /// may be null. Null is returned because no tasks are created.
      /// </summary>
      protected override List<TaskInterop> DoWork(List<VIObjectCoreInterop> moList)
      {
         IEnumerable<TagCategoryInterop> categories;

         if (!CommonUtil.IsEmpty(_id))
         {
            using (new ErrorCallbackScope(new StandardErrorCallback().SetCollectedType(typeof(Types.V1.ErrorHandling.ManagedObjectNotFound))))
            {
               categories = Client.InventoryService.TaggingService.GetCategoryById(_id);
            }
         }
         else
         {
            categories = Client.InventoryService.TaggingService.GetCategory(_name);
         }

         WriteOutput(categories, true);
         return null;
      }
   }

   /// <summary>
   /// Assigns one Tag to each entity that arrives. Every assignment asks ShouldProcess first, with
   /// ConfirmImpact Low.
   /// </summary>
   [Cmdlet("New", "TagAssignment", SupportsShouldProcess = true, ConfirmImpact = ConfirmImpact.Low)]
   [OutputType(typeof(TagAssignment))]
   public class NewTagAssignment : BaseCmdlet
   {
      #region parameters

      /// <summary>
      /// Tag is a single mandatory value, so every entity in the run receives the same tag.
      /// </summary>
      [Parameter(Position = 0, Mandatory = true)]
      [ViParameter(Mandatory = true)]
      [ObnArgumentTransformation(typeof(Tag))]
      public Tag Tag { get; set; }

      /// <summary>
      /// Entity is a single value bound from the pipeline, so each pipeline record carries one
      /// entity.
      /// </summary>
      [Parameter(Position = 1, ValueFromPipeline = true, Mandatory = true)]
      [ViParameter(Mandatory = true)]
      [ObnArgumentTransformation(typeof(VirtualMachine),
                                 typeof(VMHost),
                                 typeof(VApp),
                                 typeof(Datacenter),
                                 typeof(Folder),
                                 typeof(ResourcePool),
                                 typeof(Cluster),
                                 typeof(Datastore),
                                 typeof(DatastoreCluster),
                                 typeof(VirtualPortGroup),
                                 typeof(DistributedSwitch),
                                 typeof(DistributedPortGroup))]
      public VIObjectCore Entity { get; set; }

      [Parameter]
      [ObnArgumentTransformation(typeof(VIServer), Critical = true)]
      public VIServer[] Server { get; set; }

      #endregion

      #region BaseCmdlet overrides

      /// <summary>
      /// Wraps the single Entity, converted to the Sdk interop type, in a one-item list for the
      /// base class.
      /// </summary>
      protected override void GetMoListFromCmdletParameter(out IList<SdkVIObjectCoreInterop> moList,
                                                           out string parameterName,
                                                           out bool isServerParameterObnOnly)
      {
         moList = new List<SdkVIObjectCoreInterop>();
         moList.Add(MoHelper.ConvertToVersion<SdkVIObjectCoreInterop>(Entity));
         parameterName = "Entity";
         isServerParameterObnOnly = true;
      }

      protected override Type[] AffectedObjectTypes
      {
         [DebuggerStepThrough]
         get { return null; }
      }

      #endregion

      #region constructors

      public NewTagAssignment()
      {
         _opName = EvteTo.VimAutomation.ViCore.Cmdlets.Resources.Strings.ViCore_NewTagAssignment_OperationName;
      }

      #endregion

      #region operation

      /// <summary>
      /// The Tag is converted once, and its Name is formatted into the confirmation action text
      /// that every object reuses.
      /// </summary>
      protected override List<TaskInterop> DoWork(VIAutomation client, List<VIObjectCoreInterop> moList)
      {
         var tagInterop = MoHelper.ConvertToVersion<TagInterop>(Tag);

         string action = String.Format(Cmdlets.Resources.Strings.ViCore_NewTagAssignment_DoWork_ActionMessage, tagInterop.Name);

         foreach (var mo in moList)
         {
            // Checks that the tag and the entity belong to the same client before ShouldProcess is
            // asked.
            SharedParameterHelper.AssertSameClient(tagInterop, mo.Client);
            if (ShouldProcess(mo.ToString(), action))
            {
               try
               {
                  // The assignment is created through the entity's own client, and each created
                  // assignment is written out immediately.
                  var item = mo.Client.InventoryService.TaggingService.NewTagAssignment(mo, tagInterop);
                  WriteObject(item);
               }
               catch (VimException e)
               {
                  CoreServiceFactory.CoreService.ErrorService.ProcessError(e);
               }
            }
         }

         // Returns null because the assignments are written directly and no tasks are returned.
         return null;
      }

      #endregion
   }

   /// <summary>
   /// Removes the given tag assignments. With ConfirmImpact High, each removal asks ShouldProcess.
   /// </summary>
   [Cmdlet("Remove", "TagAssignment", SupportsShouldProcess = true, ConfirmImpact = ConfirmImpact.High)]
   [OutputType(typeof(void))]
   public class RemoveTagAssignment : BaseCmdlet
   {
      #region parameters

      /// <summary>
      /// Accepts assignment objects, for example the output of Get-TagAssignment, directly from the
      /// pipeline.
      /// </summary>
      [Parameter(Position = 0, ValueFromPipeline = true, Mandatory = true)]      
      public TagAssignment[] TagAssignment { get; set; }

      #endregion

      #region BaseCmdlet overrides

      /// <summary>
      /// Converts the assignments themselves into the object list, so DoWork receives them rather
      /// than the entities they point to.
      /// </summary>
      protected override void GetMoListFromCmdletParameter(out IList<SdkVIObjectCoreInterop> moList,
                                                           out string parameterName,
                                                           out bool isServerParameterObnOnly)
      {
         moList = MoHelper.ConvertToVersion<SdkVIObjectCoreInterop>(TagAssignment);
         parameterName = "TagAssignment";
         isServerParameterObnOnly = true;
      }

      protected override Type[] AffectedObjectTypes
      {
         [DebuggerStepThrough]
         get { return null; }
      }

      #endregion

      #region constructors

      public RemoveTagAssignment()
      {
         _opName = EvteTo.VimAutomation.ViCore.Cmdlets.Resources.Strings.ViCore_RemoveTagAssignment_OperationName; ;
      }

      #endregion

      #region operation

      /// <summary>
      /// The foreach loop casts each element to TagAssignmentInterop, so an element of any other
      /// type throws InvalidCastException. The confirmation target is the assignment's entity and
      /// the action names the tag. Removal goes through the assignment's own client, and a
      /// VimException is handed to the error service so the remaining assignments are still
      /// processed.
      /// </summary>
      protected override List<TaskInterop> DoWork(VIAutomation client, List<VIObjectCoreInterop> moList)
      {
         foreach (TagAssignmentInterop mo in moList)
         {
            string action = String.Format(Cmdlets.Resources.Strings.ViCore_RemoveTagAssignment_DoWork_ActionMessage, mo.Tag.Name);
            if (ShouldProcess(mo.Entity.ToString(), action))
            {
               try
               {
                  mo.Client.InventoryService.TaggingService.RemoveTagAssignment(mo);
               }
               catch (VimException e)
               {
                  CoreServiceFactory.CoreService.ErrorService.ProcessError(e);
               }
            }
         }

         return null;
      }

      #endregion
   }
}
