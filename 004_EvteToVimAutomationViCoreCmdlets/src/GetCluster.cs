namespace EvteTo.VimAutomation.ViCore.Cmdlets.Commands
{
   using System;
   using System.Collections.Generic;
   using System.Management.Automation;

   using EvteTo.VimAutomation.Sdk.Interop.V1;
   using EvteTo.VimAutomation.Sdk.Interop.V1.ErrorHandling;
   using EvteTo.VimAutomation.Sdk.Types.V1;
   using EvteTo.VimAutomation.Sdk.Types.V1.ErrorHandling;
   using EvteTo.VimAutomation.Sdk.Types.V1.ErrorHandling.VimException;
   using EvteTo.VimAutomation.Sdk.Util10;
   using EvteTo.VimAutomation.Sdk.Util10.ErrorHandling;
   using EvteTo.VimAutomation.Sdk.Util10Ps.BaseCmdlet;
   using EvteTo.VimAutomation.ViCore.Cmdlets.Commands.Framework;
   using EvteTo.VimAutomation.ViCore.Interop.V1;
   using EvteTo.VimAutomation.ViCore.Interop.V1.Inventory;
   using EvteTo.VimAutomation.ViCore.Interop.V1.Tagging;
   using EvteTo.VimAutomation.ViCore.Types.V1;
   using EvteTo.VimAutomation.ViCore.Types.V1.ErrorHandling;
   using EvteTo.VimAutomation.ViCore.Types.V1.Inventory;
   using EvteTo.VimAutomation.ViCore.Types.V1.RelatedObject;
   using EvteTo.VimAutomation.ViCore.Types.V1.Tagging;
   using EvteTo.VimAutomation.ViCore.Util10Ps.Provider;

   using VIObjectCoreInterop = EvteTo.VimAutomation.Sdk.Interop.V1.VIObjectCoreInterop;


   /// <summary>
   /// <para type="synopsis">Gets one or more clusters from the VC inventory. The PowerCLI session must be connected to a
   /// vCenter Server system.</para>
   /// <para type="description">The Get-Cluster function gets one or more clusters from the VI inventory or from the
   /// specified VI container.</para>
   /// <para type="link">Get-Datacenter</para>
   /// <para type="link">Get-Folder</para>
   /// <para type="link">New-Folder</para>
   /// <para type="link">Remove-Folder</para>
   /// <para type="link">Set-Folder</para>
   /// </summary>
   /// <example>
   /// <code>
   /// PS C:\> Get-Cluster -Name "Cluster01"
   /// </code>
   /// <para>Gets the cluster with name Cluster01</para>
   /// </example>
   /// <example>
   /// <code>
   /// PS C:\> Get-Cluster -Name "MyCluster" -Location "dtc-104" 
   /// </code>
   /// <para>Gets the MyCluster cluster, under the dtc-104 folder</para>
   /// </example>
   /// <example>
   /// <code>
   /// PS C:\> Get-Datacenter "Datacenter01" | Get-Cluster
   /// </code>
   /// <para>Gets all clusters under Datacenter01</para>
   /// </example>
   /// <example>
   /// <code>
   /// PS C:\> Get-Cluster -Name "Cl*"
   /// </code>
   /// <para>Gets all clusters that have a name that starts with "Cl"</para>
   /// </example>
   [Cmdlet(VerbsCommon.Get, "Cluster",
      DefaultParameterSetName = LOCATION_PARAMETER_SET,
      ConfirmImpact = ConfirmImpact.None)]
   [OutputType(typeof(Cluster))]
   public class GetCluster : ContainerCmdletBase, ParallelConnectionExecutor
   {
      #region Constants

      private const string RELATED_OBJECT_PARAMETER_SET = "RelatedObject";
      private const string EXTERNAL_RELATED_OBJECT_PARAMETER_SET = "ExternalRelatedObject";
      private const string LOCATION_PARAMETER_SET = "Location";

      #endregion

      #region Fields

      /// <summary>
      /// Backing field for the VMHost parameter; the host-moving step in
      /// TryValidateParameterListEx_OnProcessRecord also fills it, so it can hold hosts that were
      /// given through Location.
      /// </summary>
      private VMHost[] _vmHost;
      /// <summary>
      /// Backing field for the VM parameter; a null value means no VM filter, and
      /// GetMoListFromCmdletParameter then adds nothing for it.
      /// </summary>
      private VirtualMachine[] _vm;

      #endregion

      #region Parameters

      /// <summary>
      /// <para type="description">Specifies the clusters to get by their related virtual objects (folders, parent clusters, 
      /// vci objects). Accepts arrays and VI objects by value and by property name.</para>
      /// </summary>
      [Parameter(ParameterSetName = EXTERNAL_RELATED_OBJECT_PARAMETER_SET, Position = 0, Mandatory = true,
         ValueFromPipeline = true)]
      public ClusterRelatedObjectBase[] RelatedObject { get; set; }

      /// <summary>
      /// <para type="description">Specifies the name of a cluster. Accepts arrays of strings.</para>         
      /// <para type="description">When you specify the Name parameter without wildcard characters, the cmdlet returns an object
      /// if it is the default one.</para>
      /// 
      /// <para type="description">When you use the Name parameter with wildcard characters, the cmdlet 
      /// retrieves all clusters with matchig names.</para>
      /// </summary>
      [Parameter(ParameterSetName = LOCATION_PARAMETER_SET, Position = 0)]
      [Parameter(ParameterSetName = RELATED_OBJECT_PARAMETER_SET, Position = 0)]
      [ValidateNotNullOrEmpty]
      public override string[] Name
      {
         get { return _name; }
         set { _name = value; }
      }

      /// <summary>
      /// <para type="description">Specifies the virtual machines whose parent clusters you want to get.
      /// Accepts arrays of virtual machines. Accepts virtual machine objects by value.</para>
      /// <para type="description">This parameter can work only with virtual machines that are available in the current 
      /// virtual infrastructure inventory. Tis parameter is ignored for offline virtual machines.</para>
      /// </summary>
      [Parameter(ParameterSetName = RELATED_OBJECT_PARAMETER_SET, ValueFromPipeline = true)]
      [ObnArgumentTransformation(typeof(VirtualMachine), Critical = true)]
      [ValidateNotNullOrEmpty]
      public VirtualMachine[] VM
      {
         get { return _vm; }
         set { _vm = value; }
      }

      /// <summary>
      /// <para type="description">Specifies the VMHosts whose parent clusters you want to get. Accepts arrays
      /// of VMHosts.</para>
      /// </summary>
      [Parameter(ParameterSetName = RELATED_OBJECT_PARAMETER_SET, ValueFromPipeline = true)]
      [Alias("Host")]
      [ObnArgumentTransformation(typeof(VMHost), Critical = true)]
      [ValidateNotNullOrEmpty]
      public VMHost[] VMHost
      {
         get { return _vmHost; }
         set { _vmHost = value; }
      }

      /// <summary>
      /// <para type="description">Specifies the locations from which to get the clusters. Accepts arrays of objects and inputs from
      /// the pipeline.</para>
      /// <para type="description">If the parameter Location is specified the cmdlet retrieves a list of all 
      /// clusters which are direct children of the specified locations.</para>
      /// <para type="description">If the parameter NoRecursion is also set, the cmdlet retrieves only clusters which are
      /// direct children for the current location.</para>
      /// <para type="description">When used with parameter Name, the cmdlet retrieves only clusters which are direct children of 
      /// the specified locations and have a matching names. Without wildcard characters specifies the exact name of the cluster that 
      /// you want to retrieve.</para>
      /// <para type="description">When used with the Name parameter, if a cluster does not exist in the specified location or the 
      /// name is with wildcard character symbols but there are not results according to this pattern the function retrieves a null 
      /// value that represents no results and also generates a non-terminating error.</para>
      /// <para type="description">Otherwise, a non-terminating error is generated and the cmdlet retrieves all clusters from the current 
      /// folder drive. If there is no such an object, an exception is thrown.</para>
      /// </summary>
      [Parameter(Mandatory = false, ValueFromPipeline = true, ParameterSetName = LOCATION_PARAMETER_SET)]
      [ObnArgumentTransformation(typeof(Folder), typeof(Datacenter), Critical = true)]
      [ViParameter(Mandatory = false)]
      [ProviderContext(SearchUp = false)]
      public VIContainer[] Location
      {
         get { return _containers; }
         set { _containers = value; }
      }

      /// <summary>
      /// <para type="description">When you use NoRecursion paremeter, Get-Cluster cmdlet retrieves only those
      /// object which are direct children for the current version</para>
      /// </summary>
      [Parameter(ParameterSetName = LOCATION_PARAMETER_SET)]
      public override SwitchParameter NoRecursion
      {
         get { return _noRecursion; }
         set { _noRecursion = value; }
      }

      /// <summary>
      /// <para type="description">Specifies the tag object by which to filter the result.</para>
      /// </summary>
      [Parameter(ParameterSetName = LOCATION_PARAMETER_SET)]
      [Parameter(ParameterSetName = RELATED_OBJECT_PARAMETER_SET)]
      [ObnArgumentTransformation(typeof(Tag), Critical = true)]
      [ValidateNotNullOrEmpty]
      public Tag[] Tag { get; set; }

      /// <summary>
      /// Server belongs to the Location, RelatedObject and ById sets but not to
      /// ExternalRelatedObject, whose objects are resolved without a server choice.
      /// </summary>
      [Parameter(ParameterSetName = LOCATION_PARAMETER_SET)]
      [Parameter(ParameterSetName = RELATED_OBJECT_PARAMETER_SET)]
      [Parameter(ParameterSetName = "ById")]
      [ObnArgumentTransformation(typeof(VIServer), Critical = true)]
      public override VIServer[] Server { get; set; }

      #endregion

      #region Protected abstract members

      /// <summary>
      /// Only folders and datacenters may parent a cluster here; this list matches the types
      /// accepted by the Location transformation attribute.
      /// </summary>
      protected override IEnumerable<Type> ValidLocationTypes
      {
         get { return new Type[] { typeof(Folder), typeof(Datacenter) }; }
      }

      /// <summary>
      /// Null because this cmdlet only reads the inventory and changes no object.
      /// </summary>
      protected override Type[] AffectedObjectTypes
      {
         get
         {
            return null;
         }
      }

      #endregion

      #region Constructors

      public GetCluster() : base()
      {
         _opName = ResourceHelper.ResourceService.GetString("Core_GetCluster_Ctor_OperationName");
      }

      #endregion

      #region base class override methods

      /// <summary>
      /// Gathers every object parameter into one list for the parallel executor and builds a
      /// comma-separated name for messages. For example, with VM and Tag set it yields "VM,Tag"
      /// after the leading comma is trimmed.
      /// </summary>
      protected override void GetMoListFromCmdletParameter(out IList<VIObjectCoreInterop> moList, out string parameterName,
                                                            out bool isServerParameterObnOnly)
      {
         parameterName = "";
         isServerParameterObnOnly = false;

         // The order here (Location, VM, VMHost, Tag) sets the order of the names in
         // parameterName; the worker later sorts the items back out by type.
         var refs = new List<VIObjectCore>();
         if (!CommonUtil.IsEmpty(Location))
         {
            refs.AddRange(Location);
            parameterName = LOCATION_PARAMETER_SET;
         }
         // VM and VMHost are checked against null only, not emptiness, because
         // ValidateNotNullOrEmpty already rejects empty arrays bound by the user.
         if (_vm != null)
         {
            refs.AddRange(_vm);
            parameterName = parameterName + ",VM";
         }
         if (_vmHost != null)
         {
            refs.AddRange(_vmHost);
            parameterName = parameterName + ",VMHost";
         }
         if (Tag != null)
         {
            refs.AddRange(Tag);
            parameterName = parameterName + ",Tag";
         }

         // A null moList, rather than an empty one, is returned when no object parameter was
         // given.
         moList = refs.Count > 0 ? MoHelper.ConvertToVersion<VIObjectCoreInterop>(refs) : null;

         if (!string.IsNullOrEmpty(parameterName))
         {
            // Every name after the first is appended with a leading comma, so when Location is
            // absent the string starts with ','. For example, ",VMHost" becomes "VMHost".
            parameterName = parameterName.TrimStart(new char[] { ',' });
         }
      }

      /// <summary>
      /// A VMHost can arrive through the pipeline-bound Location parameter. Such hosts are moved
      /// into the VMHost filter before base validation runs, so that validation does not reject
      /// them as an invalid location type.
      /// </summary>
      protected override bool TryValidateParameterListEx_OnProcessRecord()
      {
         if (_containers != null)
         {
            var containersList = new List<VIContainer>(_containers);
            // An empty array stands in for a null _vmHost, so the list can be built without a null
            // check.
            var vmHostsList = new List<VMHost>(_vmHost ?? new VMHost[] { });

            // The loop walks backwards so that RemoveAt does not shift indexes that have not been
            // visited yet.
            for (var i = containersList.Count - 1; i >= 0; i--)
            {
               var vmHost = containersList[i] as VMHost;
               if (vmHost != null)
               {
                  // A host given both as Location and as VMHost is added only once.
                  if (!vmHostsList.Contains(vmHost))
                  {
                     vmHostsList.Add(vmHost);
                  }
                  containersList.RemoveAt(i);
               }
            }
            
            // _vmHost is left as it was when no host was found, so a null one is not reported as
            // ",VMHost".
            _containers = containersList.ToArray();
            _vmHost = vmHostsList.Count > 0 ? vmHostsList.ToArray() : _vmHost;
         }

         return base.TryValidateParameterListEx_OnProcessRecord();
      }

      /// <summary>
      /// External related objects are resolved here, on the calling thread, and never reach the
      /// parallel worker. Every other parameter set goes through the base class pipeline.
      /// </summary>
      protected override void ProcessRecordErrorHandled()
      {
          if (ParameterSetName == EXTERNAL_RELATED_OBJECT_PARAMETER_SET)
          {
              foreach (var relatedObject in RelatedObject)
              {
                  // Items that are not ClusterRelatedObject are skipped without any output or
                  // error.
                  var clusterRelatedObj = relatedObject as ClusterRelatedObject;
                  if (clusterRelatedObj != null)
                  {
                      try
                      {
                          foreach (var c in clusterRelatedObj.ToCuster())
                          {
                              WriteObject(c);
                          }
                      }
                      catch (VimException vimException)
                      {
                          // A failure on one related object goes to the error service, and the
                          // loop continues with the remaining objects.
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
      #endregion


      #region ParallelCmdletExecution methods

      /// <summary>
      /// This overload is not used, because the work for each connection is done by the worker that
      /// CreateWorker returns.
      /// </summary>
      protected override List<ViCore.Interop.V1.Task.TaskInterop> DoWork(VIAutomation client, List<ViCore.Interop.V1.VIObjectCoreInterop> refs)
      {
         throw new NotImplementedException("The cmdlet logic is implemented in GetClusterWorker class");
      }

      /// <summary>
      /// One worker is created per connection. Name, Id and NoRecursion are passed by value at this
      /// point, so the worker does not read cmdlet state from another thread.
      /// </summary>
      public CmdletWorker CreateWorker(ThreadSafeList outputSink, string connectionId, List<VIObjectCoreInterop> moList)
      {
         return new GetClusterWorker(outputSink, connectionId,
                              CommonUtil.DowncastList<VIObjectCoreInterop, ViCore.Interop.V1.VIObjectCoreInterop>(moList),
                              _name, _id, _noRecursion);
      }

      public void WriteOutput(object obj)
      {
         WriteObject(obj);
      }
      #endregion
   }


   /// <summary>
   /// CmdletWorker class, that is inserted into the ParallelProcessor, to execute the logic of Get-Cluster
   /// </summary>
   public class GetClusterWorker : ViCore.Util10Ps.BaseCmdlet.CmdletWorker
   {
      #region Fields

      /// <summary>
      /// These filters are read-only for the worker's whole life, because each worker runs on its
      /// own connection thread.
      /// </summary>
      private readonly string[] _name;
      private readonly string[] _id;
      private readonly bool _noRecursion;

      #endregion

      public GetClusterWorker(ThreadSafeList outputSink, string connectionId, List<ViCore.Interop.V1.VIObjectCoreInterop> moList, string[] name, string[] id, bool noRecursion)
         : base(outputSink, connectionId, moList)
      {
         _name = name;
         _id = id;
         _noRecursion = noRecursion;
      }

      /// <summary>
      /// Runs one query for one connection and sends each cluster to the shared output sink. It
      /// returns null because no server tasks are created.
      /// </summary>
      protected override List<ViCore.Interop.V1.Task.TaskInterop> DoWork(List<ViCore.Interop.V1.VIObjectCoreInterop> moList)
      {
         var containers = new List<VIContainerInterop>();
         var vms = new List<VirtualMachineInterop>();
         var hosts = new List<VMHostInterop>();
         var tag = new List<TagInterop>();

         // Splits the mixed object list into hosts, VMs, containers and tags, which are then
         // passed to the query as separate filters.
         CommonUtil.DispatchItemsByType(moList, hosts, vms, containers, tag);

         // Search by Id
         if (!CommonUtil.IsEmpty(_id))
         {
            // If Id is given, all other filters are ignored. ManagedObjectNotFound errors for ids
            // that cannot be found are collected in this scope instead of stopping the stream.
            using (var errorCallbackScope = new ErrorCallbackScope(
               new StandardErrorCallback().SetCollectedType(typeof(ManagedObjectNotFound))))
            {
               foreach (var cluster in Client.InventoryService.GetClusterStream(_id, null, null, true, null, null))
               {
                  WriteOutput(cluster);
               }
            }
         }
         // Search by other criteria
         else
         {
            // Recursion is on unless NoRecursion is set. An empty host or VM list is passed as
            // null, which means no filter; an empty list could instead mean that nothing matches.
            foreach (var cluster in Client.InventoryService.GetClusterStream(null, _name, containers, !_noRecursion,
                                          hosts.Count == 0 ? null : hosts.ToArray(),
                                          vms.Count == 0 ? null : vms.ToArray(),
                                          tag))
            {
               WriteOutput(cluster);
            }
         }

         return null;
      }
   }
}
