/*
 * Retrieves server-side views by one of four routes, selected by parameter set: inventory objects
 * (VIObject), managed object references (Id), an entity type search with an optional root and
 * string filter (ViewType), or objects that can produce their own view (RelatedObject). The cmdlet
 * collects inventory objects as input, and for each connection it builds a GetViewWorker that
 * fetches the views, sharing one output list with it. The worker's DoWork picks the first
 * non-empty route in this order: input objects, then Id, then ViewType. In the Id route the worker
 * records every returned view in the shared list under a lock. At end of processing the cmdlet
 * compares each requested Id with that list and writes a non-terminating not-found error for any
 * missing reference. RelatedObject views are produced in ProcessRecordErrorHandled, after the base
 * processing for the record.
 */
#region Using directives

using System.Collections;
using System.Collections.Generic;
using System.Collections.Specialized;
using System;
using System.Linq;
using System.Management.Automation;
using EvteTo.Vim;
using EvteTo.VimAutomation.Sdk.Interop.V1;
using EvteTo.VimAutomation.Sdk.Types.V1;
using EvteTo.VimAutomation.Sdk.Types.V1.ErrorHandling;
using EvteTo.VimAutomation.Sdk.Types.V1.ErrorHandling.VimException;
using EvteTo.VimAutomation.Sdk.Util10;
using EvteTo.VimAutomation.Sdk.Util10.ErrorHandling;
using EvteTo.VimAutomation.Sdk.Util10Ps.BaseCmdlet;
using EvteTo.VimAutomation.ViCore.Common;
using EvteTo.VimAutomation.ViCore.Interop.V1;
using EvteTo.VimAutomation.ViCore.Types.V1;
using EvteTo.VimAutomation.ViCore.Util10Ps.BaseCmdlet;

using VIObjectCoreInterop = EvteTo.VimAutomation.Sdk.Interop.V1.VIObjectCoreInterop;
using CoreVIObjectCoreInterop = EvteTo.VimAutomation.ViCore.Interop.V1.VIObjectCoreInterop;
using SdkCmdletWorker = EvteTo.VimAutomation.Sdk.Util10Ps.BaseCmdlet.CmdletWorker;
using CmdletWorker = EvteTo.VimAutomation.ViCore.Util10Ps.BaseCmdlet.CmdletWorker;
using ErrorCategory = EvteTo.VimAutomation.Sdk.Types.V1.ErrorHandling.VimException.ErrorCategory;
using BaseCmdlet = EvteTo.VimAutomation.ViCore.Util10Ps.BaseCmdlet.BaseCmdlet;

#endregion Using directives

namespace EvteTo.VimAutomation.ViCore.Cmdlets.Commands.DotNetInterop
{
   [Cmdlet(VerbsCommon.Get, "View", DefaultParameterSetName = GetVIView.VIOBJECT_PSET)]
   [OutputType(new[] { typeof(ViewBase)})]
   public class GetVIView : BaseCmdlet, ParallelConnectionExecutor
   {
      #region Constants

      // Names of the four parameter sets. VIOBJECT_PSET is the default.
      const string RELATED_OBJECT_PSET = "GetViewByRelatedObject";
      const string VIOBJECT_PSET = "GetViewByVIObject";
      const string VIEW_PSET = "GetView";
      const string ENTITY_PSET = "GetEntity";

      #endregion Constants

      #region Fields

      private ManagedObjectReference[] _idList;
      private VIObject[] _objectList;
      private Type _viewType;
      private ManagedObjectReference _searchRoot;
      private Hashtable _filter;
      private string[] _property;
      private VIServer[] _server;
      // Shared with every worker built by CreateWorker. Workers add views fetched by Id to it, and
      // EndProcessingErrorHandled reads it to report references that were never found.
      private List<ViewBase> outputViewList;
      private ViewBaseMirroredObject[] _relatedObject;

      #endregion Fields

      #region Parameters and Properties

      [Parameter(ParameterSetName = VIEW_PSET)]
      [Parameter(ParameterSetName = ENTITY_PSET)]
      [ObnArgumentTransformationAttribute(typeof(VIServer), Critical = true)]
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

      // Built only from Server, which can be bound only in the Id and ViewType parameter sets.
      public override List<VIConnection> ConnectionListFromParameter
      {
         get
         {
            return GetConnectionListFromParameter(this.Server);
         }
      }

      [ValidateNotNullOrEmpty]
      [ViParameter(Mandatory = true)]
      [Parameter(Position = 0, Mandatory = true, ValueFromPipeline = true, ParameterSetName = GetVIView.VIOBJECT_PSET)]
      [ObnArgumentTransformationAttribute(typeof(EvteTo.VimAutomation.ViCore.Types.V1.Inventory.Datacenter),
          typeof(EvteTo.VimAutomation.ViCore.Types.V1.Inventory.Folder),
          typeof(EvteTo.VimAutomation.ViCore.Types.V1.Inventory.VirtualMachine),
          typeof(VIServer),
          typeof(EvteTo.VimAutomation.ViCore.Types.V1.Inventory.Template),
          typeof(EvteTo.VimAutomation.ViCore.Types.V1.Inventory.Cluster),
          typeof(EvteTo.VimAutomation.ViCore.Types.V1.Inventory.ResourcePool),
          typeof(EvteTo.VimAutomation.ViCore.Types.V1.Inventory.VApp),
          typeof(EvteTo.VimAutomation.ViCore.Types.V1.Inventory.VMHost),
          typeof(EvteTo.VimAutomation.ViCore.Types.V1.DatastoreManagement.Datastore),
          typeof(EvteTo.VimAutomation.ViCore.Types.V1.DatastoreManagement.DatastoreCluster),
          typeof(EvteTo.VimAutomation.ViCore.Types.V1.OSCustomization.OSCustomizationSpec),
          typeof(EvteTo.VimAutomation.ViCore.Types.V1.Host.Networking.DistributedSwitch),
          typeof(EvteTo.VimAutomation.ViCore.Types.V1.Host.Networking.VirtualSwitch),
          typeof(EvteTo.VimAutomation.ViCore.Types.V1.Host.Profile.VMHostProfile),
          typeof(EvteTo.VimAutomation.ViCore.Types.V1.Alarm.AlarmDefinition),
          typeof(EvteTo.VimAutomation.ViCore.Types.V1.Host.Networking.DistributedPortGroup))]
      public VIObject[] VIObject
      {
         get { return this._objectList; }
         set
         {
            this._objectList = value;
         }
      }

      /// <summary>
      /// The view given by its managed object id.
      /// </summary>
      [ValidateNotNullOrEmpty]
      [Parameter(Position = 0, Mandatory = true, ParameterSetName = GetVIView.VIEW_PSET)]
      [MoRefTransformation()]
      public ManagedObjectReference[] Id
      {
         get { return this._idList; }
         set
         {
            this._idList = value;
         }
      }

      /// <summary>
      /// The search root of the managed entity search.
      /// </summary>
      [Parameter(ParameterSetName = GetVIView.ENTITY_PSET)]
      [MoRefTransformation()]
      public ManagedObjectReference SearchRoot
      {
         get { return this._searchRoot; }
         set
         {
            this._searchRoot = value;
         }
      }

      /// <summary>
      /// The type of the managed entity.
      /// </summary>
      [Parameter(Mandatory = true, ParameterSetName = GetVIView.ENTITY_PSET)]
      [ValidateViewType]
      [ViewTypeTransformationAttribute]
      [ValidateNotNullOrEmpty]
      public Type ViewType
      {
         get { return this._viewType; }
         set
         {
            this._viewType = value;
         }
      }

      /// <summary>
      /// The filter by field values of the view.
      /// </summary>
      [Parameter(ParameterSetName = GetVIView.ENTITY_PSET)]
      public Hashtable Filter
      {
         get { return this._filter; }
         set
         {
            this._filter = value;
         }
      }

      // Passed unchanged to every view fetch and to RelatedObject.GetVIView.
      [Parameter(ParameterSetName = RELATED_OBJECT_PSET)]
      [Parameter(ParameterSetName = VIOBJECT_PSET)]
      [Parameter(ParameterSetName = ENTITY_PSET)]
      [Parameter(ParameterSetName = VIEW_PSET)]
      public string[] Property
      {
         get { return this._property; }
         set
         {
            this._property = value;
         }
      }


      [ValidateNotNullOrEmpty]
      [Parameter(Mandatory = true, ValueFromPipeline = true, ParameterSetName = RELATED_OBJECT_PSET)]
      public ViewBaseMirroredObject[] RelatedObject
      {
         get
         {
            return this._relatedObject;
         }

         set
         {
            this._relatedObject = value;
         }
      }

      protected override Type[] AffectedObjectTypes
      {
         get
         {
            return null;
         }
      }

      #endregion Parameters and Properties

      #region Implementation

      // Only VIObject becomes input here. Id, ViewType, SearchRoot and Filter reach the worker
      // through CreateWorker instead.
      protected override void GetMoListFromCmdletParameter(out IList<VIObjectCoreInterop> moList, out string parameterName,
          out bool isServerParameterObnOnly)
      {
         var inputSet = new List<CoreVIObjectCoreInterop>();
         parameterName = "";

         if (this.VIObject != null)
         {
            inputSet.AddRange(MoHelper.ConvertToVersion<CoreVIObjectCoreInterop>(this.VIObject));
            parameterName = "VIObject";
         }

         // An empty input is reported as null. This matters in the worker, where a null list sends
         // DoWork to the Id or ViewType route.
         if (inputSet.Count == 0)
         {
            moList = null;
         }
         else
         {
            moList = inputSet.ToArray();
         }

         isServerParameterObnOnly = false;
      }

      protected override void BeginProcessingErrorHandled()
      {
         // Avoid null reference exception in the EndProcessing method
         outputViewList = new List<ViewBase>();

         base.BeginProcessingErrorHandled();
      }

      protected override void ProcessRecordErrorHandled()
      {
         // Chain base class call in the beginning
         // so that the normal processing takes place
         // before the outputting of the RelatedObject views
         base.ProcessRecordErrorHandled();

         // Each related object fetches its own view. A failure on one item is wrapped as an
         // ObjectNotFound error that carries the item and the original message, and the loop moves
         // on to the next item.
         if (RelatedObject != null)
         {
            foreach (var item in this.RelatedObject)
            {
               try
               {
                  var view = item.GetVIView(this.Property);
                  this.WriteOutput(view);
               }
               catch (Exception ex)
               {
                  VimException vimException = ExceptionHelper.CreateClientSideException(
                     "Core_GetView_RelatedObject_ViError",
                     ErrorCategory.ObjectNotFound,
                     item,
                     ex,
                     typeof(VimException),
                     ResourceHelper.ResourceService,
                     null,
                     ex.Message);

                  CoreServiceFactory.CoreService.ErrorService.ProcessError(vimException);
               }
            }
         }
      }

      // Runs after all workers have finished, so the shared list holds every view fetched by Id.
      protected override void EndProcessingErrorHandled()
      {
         if (Id != null)
         {
            foreach (var moRef in this._idList)
            {
               // A reference with an empty type takes its value as its type too. This changes the
               // objects in _idList itself before the string comparison below.
               moRef.Type = string.IsNullOrEmpty(moRef.Type) ? moRef.Value : moRef.Type;
               bool found = false;
               foreach (var view in outputViewList)
               {
                  // Matches by the references' string forms, ignoring case, so a match does not
                  // depend on how the user cased the Id.
                  if (view.MoRef.ToString().Equals(moRef.ToString(), StringComparison.OrdinalIgnoreCase))
                  {
                     found = true;
                     break;
                  }
               }
               if (!found)
               {
                  // Non-terminating, so one missing Id does not stop the remaining checks or the
                  // pipeline.
                  this._messageHelper.WriteNonTerminatingError(ExceptionHelper.CreateClientSideException(
                                    "Core_GetView_WriteNotFoundError",      // ErrorId
                                    ErrorCategory.ObjectNotFound,           // Category
                                    null,                                   // TargetObject
                                    null,                                   // InternalException
                                    typeof(VimException),                   // ExceptionClass
                                    ResourceHelper.ResourceService,         // resource service
                                    null,
                                    moRef.ToString()                        // Error message params
                                    ));
               }
            }
         }

         base.EndProcessingErrorHandled();
      }

      protected override List<EvteTo.VimAutomation.ViCore.Interop.V1.Task.TaskInterop> DoWork(
          VIAutomation client, List<CoreVIObjectCoreInterop> moList)
      {
         throw new NotImplementedException("The cmdlet logic is implemented in GetViewWorker class");
      }

      // Every worker receives the same outputViewList instance. That is why GetViewWorker locks it
      // before adding to it.
      public SdkCmdletWorker CreateWorker(ThreadSafeList outputSink, string connectionId,
          List<VIObjectCoreInterop> moList)
      {
         return new GetViewWorker(outputSink,
                                 connectionId,
                                 CommonUtil.DowncastList<VIObjectCoreInterop, CoreVIObjectCoreInterop>(moList), _idList, 
                                 _viewType, _searchRoot, _filter, _property, outputViewList);
      }

      public void WriteOutput(object obj)
      {
         this.WriteObject(obj);
      }

      #endregion Implementation

   }

   /// <summary>
   /// Fetches views for one connection. The route is chosen by which input is present: input
   /// objects first, then the Id list, then the view type.
   /// </summary>
   public class GetViewWorker : CmdletWorker
   {
      /// <summary>
      /// VIServer inputs are requested under this fixed id rather than under their own Id.
      /// </summary>
      private const string SERVICE_INSTANCE_ID = "ServiceInstance-ServiceInstance";
      private readonly ManagedObjectReference[] _idList;
      private readonly Type _viewType;
      private readonly ManagedObjectReference _searchRoot;
      private readonly Hashtable _filter;
      private readonly string[] _property;
      private readonly List<ViewBase> _outputViewList;

      public GetViewWorker(ThreadSafeList outputSink, string connectionId, List<CoreVIObjectCoreInterop> moList,
          ManagedObjectReference[] idList, Type viewType, ManagedObjectReference searchRoot,
          Hashtable filter, string[] property, List<ViewBase> outputViewList) :

          base(outputSink, connectionId, moList)
      {
         this._idList = idList;
         this._outputViewList = outputViewList;
         this._property = property;
         this._filter = filter;
         this._searchRoot = searchRoot;
         this._viewType = viewType;
      }

      protected override List<EvteTo.VimAutomation.ViCore.Interop.V1.Task.TaskInterop> DoWork(List<CoreVIObjectCoreInterop> moList)
      {
         if (moList != null)
         {
            // Groups the ids by client so that each client gets a single bulk call. For example,
            // three VMs on one server and one on another give two calls.
            var request = new Dictionary<VIAutomation, List<string>>();

            // sort objects for Bulk call
            foreach (EvteTo.VimAutomation.ViCore.Interop.V1.VIObjectInterop mo in moList)
            {
               if (!request.ContainsKey(mo.Client))
               {
                  request.Add(mo.Client, new List<string>());
               }

               // A server object has no managed object id of its own to ask for, so the service
               // instance id is used in its place.
               if (mo is VIServer)
               {
                  request[mo.Client].Add(SERVICE_INSTANCE_ID);
               }
               else
               {
                  request[mo.Client].Add(mo.Id);
               }
            }

            foreach (var item in request)
            {
               // Views found this way are not added to the shared list, because only the Id route
               // is checked for not-found errors.
               var views = item.Key.MoService.GetViNetView(item.Value, _property);

               if (views.Count > 0)
               {
                  WriteOutput(views, true);
               }
            }
         }
         else if (_idList != null)
         {
            foreach (ManagedObjectReference id in this._idList)
            {
               // One call per reference, so each result can be added to the shared list as it
               // arrives. A null or empty result adds nothing, and the cmdlet later reports that
               // Id as not found.
               var views = this.Client.MoService.GetViNetView(new [] {id.ToString()}, _property);

               if (views != null && views.Count > 0)
               {
                  WriteOutput(views, true);

                  // Workers for different connections can append to the same list, so the append
                  // is serialized.
                  lock ((_outputViewList))
                  {
                     _outputViewList.AddRange(views);
                  }
               }
            }
         }
         else if (_viewType != null)
         {
            IList<EntityViewBase> views = null;
            try
            {
               // The entity type is sent by its class name. The search root goes as a string or
               // null, and the filter goes as null when none was given.
               views = this.Client.MoService.GetViNetEntityView(this._viewType.Name, _searchRoot != null ? _searchRoot.ToString() : null, TryGetFilterParam(), 
                  _property);
            }
            catch (EvteTo.VimAutomation.ViCore.Types.V1.ErrorHandling.InvalidArgument vimArgException)
            {
               // Distributed client side VimException, indicating that the requested object format is invalid.
               if (vimArgException.ErrorId == "Client20_MoServiceImpl_GetNetInteropEntityView_InvalidBeginEntity")
               {
                  // Only this error id, an invalid search root, is turned into a terminating
                  // error. Every other InvalidArgument is rethrown with its original stack.
                  throw ExceptionHelper.MakeDistributedTerminatingError(vimArgException);
               }
               else
               {
                  throw;
               }
            }
            if (views != null && views.Count > 0)
            {
               WriteOutput(views, true);
            }
         }

         // Views are written through WriteOutput, so no tasks are returned.
         return null;
      }

      /// <summary>
      /// Converts the Filter hashtable into name/value pairs of strings and returns null when no
      /// filter was given. PowerShell may wrap keys and values in PSObject, so they are unwrapped
      /// first. For example, @{Name="vm1"} becomes Name=vm1.
      /// </summary>
      private NameValueCollection TryGetFilterParam()
      {
      NameValueCollection filter = null;

         if (_filter != null)
         {
            filter = new NameValueCollection();

            foreach (DictionaryEntry item in _filter)
            {
               object key = item.Key is PSObject ? (((PSObject)item.Key).BaseObject) : item.Key;
               object val = item.Value is PSObject ? (((PSObject)item.Value).BaseObject) : item.Value;

               // Any non-string key or value stops the whole cmdlet, and the error names both
               // runtime types. For example, @{Name=5} reports String and Int32.
               if (!(key is string) || !(val is string))
               {
                  throw ExceptionHelper.MakeDistributedTerminatingError(ExceptionHelper.CreateClientSideException(
                                    "Core_GetVIView_TryGetFilterParam_InvalidValue",
                                    ErrorCategory.InvalidArgument,
                                    _filter,
                                    null,
                                    typeof(VimException),
                                    ResourceHelper.ResourceService,
                                    null,
                                    key != null ? key.GetType().Name : "null",
                                    val != null ? val.GetType().Name : "null"
                                    ));
               }

               filter.Add((string)key, (string)val);
            }
         }

         return filter;
      }
   }
}
