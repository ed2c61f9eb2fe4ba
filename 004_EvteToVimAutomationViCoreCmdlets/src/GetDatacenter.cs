namespace EvteTo.VimAutomation.ViCore.Cmdlets.Commands
{
   using System;
   using System.Collections.Generic;
   using System.Linq;
   using System.Management.Automation;

   using EvteTo.VimAutomation.Sdk.Interop.V1;
   using EvteTo.VimAutomation.Sdk.Types.V1;
   using EvteTo.VimAutomation.Sdk.Types.V1.ErrorHandling.VimException;
   using EvteTo.VimAutomation.Sdk.Util10;
   using EvteTo.VimAutomation.Sdk.Util10Ps.BaseCmdlet;
   using EvteTo.VimAutomation.ViCore.Cmdlets.Commands.Framework;
   using EvteTo.VimAutomation.ViCore.Cmdlets.Commands.Framework.DefaultValue;
   using EvteTo.VimAutomation.ViCore.Interop.V1;
   using EvteTo.VimAutomation.ViCore.Interop.V1.Inventory;
   using EvteTo.VimAutomation.ViCore.Interop.V1.Tagging;
   using EvteTo.VimAutomation.ViCore.Types.V1;
   using EvteTo.VimAutomation.ViCore.Types.V1.Inventory;
   using EvteTo.VimAutomation.ViCore.Types.V1.RelatedObject;
   using EvteTo.VimAutomation.ViCore.Types.V1.Tagging;
   using EvteTo.VimAutomation.ViCore.Util10Ps.Provider;

   using VIObjectCoreInterop = EvteTo.VimAutomation.Sdk.Interop.V1.VIObjectCoreInterop;


   /// <summary>
   /// <para type="synopsis">Gets one or more datacenters from the VC inventory. The PowerCLI session must be connected to a
   /// vCenter Server system.</para>
   /// <para type="description">The Get-Datacenter function gets one or more datacenters from the VI inventory or from the
   /// specified folder.</para>
   /// <para type="link">Get-Folder</para>
   /// </summary>
   /// <example>   
   /// <code>
   /// PS C:\> Get-Datacenter -Name "Datacenter01"
   /// </code>
   /// <para>Gets the datacenter with name Datacenter01</para>   
   /// </example>
   [Cmdlet(VerbsCommon.Get, "Datacenter",
      ConfirmImpact = ConfirmImpact.None,
      DefaultParameterSetName = LOCATION_PARAMETER_SET)]
   [OutputType(typeof(Datacenter))]
   public class GetDatacenter : ContainerCmdletBase, ParallelConnectionExecutor
   {
      #region Constants

      /// <summary>
      /// EXTERNAL_RELATED_OBJECT_PARAMETER_SET is bound only through the RelatedObject parameter
      /// and is resolved locally in ProcessRecordErrorHandled.
      /// </summary>
      private const string EXTERNAL_RELATED_OBJECT_PARAMETER_SET = "ExternalRelatedObject";
      private const string RELATED_OBJECT_PARAMETER_SET = "RelatedObject";
      private const string LOCATION_PARAMETER_SET = "Location";

      #endregion

      #region Fields

      /// <summary>
      /// Backing field for the Cluster parameter; null means that no cluster filter is added to the
      /// object list.
      /// </summary>
      private Cluster[] _cluster;
      private VirtualMachine[] _vm;
      private VMHost[] _vmHost;

      #endregion

      #region Parameters

      /// <summary>
      /// <para type="description">Specifies the name of the datacenter. Accepts arrays of strings.</para>
      /// <para type="description">Typically, you use the Name property for the exact name match</para>
      /// <para type="description">When you use the Name parameter with wildcard characters, the cmdlet 
      /// retrieves all datacenters with matchig names.</para>   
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
      /// <para type="description">Specifies the virtual machines whose parent datacenters you want to get.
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
      /// <para type="description">Specifies the clusters whose parent datacenters you want to get.
      /// Accepts arrays of clusters.</para>
      /// <para type="description">This parameter can work only with clusters that are available in the current 
      /// virtual infrastructure inventory.</para>
      /// </summary>
      [Parameter(ParameterSetName = RELATED_OBJECT_PARAMETER_SET, ValueFromPipeline = true)]
      [ObnArgumentTransformation(typeof(Cluster), Critical = true)]
      [ValidateNotNullOrEmpty]
      public Cluster[] Cluster
      {
         get { return _cluster; }
         set { _cluster = value; }
      }

      /// <summary>
      /// <para type="description">Specifies the VMHosts whose parent datacenters you want to get. Accepts arrays
      /// of VMHosts.</para>
      /// </summary>
      [Parameter(ParameterSetName = RELATED_OBJECT_PARAMETER_SET, ValueFromPipeline = true)]
      [ObnArgumentTransformation(typeof(VMHost), Critical = true)]
      [ValidateNotNullOrEmpty]
      public VMHost[] VMHost
      {
         get { return _vmHost; }
         set { _vmHost = value; }
      }

      /// <summary>
      /// <para type="description">Specifies the locations from which to get the datacenters. Accepts arrays of folders and inputs from
      /// the pipeline.</para>
      /// <para type="description">If the parameter Location is specified the cmdlet retrieves a list of all 
      /// datacenters which are direct children of the specified location.</para>
      /// <para type="description">If the parameter NoRecursion is also set, the cmdlet retrieves only datacenters which are
      /// direct children for the current location.</para>
      /// <para type="description">When used with parameter Name, the cmdlet retrieves only datacenters which are direct children of 
      /// the specified location and have a matching name. Without wildcard characters specifies the exact name of the datacenter that 
      /// you want to retrieve.</para>
      /// <para type="description">When used with the Name parameter, if a datacenter does not exist in the specified location or the 
      /// name is with wildcard character symbols but there are not results according to this pattern the function retrieves a null 
      /// value that represents no results and also generates a non-terminating error.</para>
      /// <para type="description">Otherwise, a non-terminating error is generated and the cmdlet retrieves all datacenters from the current 
      /// folder drive. If there is no such an object, an exception is thrown.</para>
      /// </summary>
      [Parameter(Mandatory = false, ValueFromPipeline = true, ParameterSetName = LOCATION_PARAMETER_SET)]
      [ObnArgumentTransformation(typeof(Folder), Critical = true)]
      [ViParameter(Mandatory = false)]
      [ProviderContext(SearchUp = false)]
      public Folder[] Location
      {
         // The base class stores locations as VIContainer[], which can also hold a default
         // placeholder array. The getter turns that storage into a Folder[] for callers.
         get
         {
            Folder[] locationParameter = null;

            if (_containers != null)
            {
               // If nothing was passed to the parameter
               if (_containers is DefaultMoValue[])
               {
                  // Check if the default value for the container is returned -- if it is a folder that was passed to the parameters previously,
                  // then the PowerCLI session is connected in 5.1 mode or newer. 
                  // Otherwise, the PowerCLI session is connected in 5.0 or older.
                  if (_containers == DefaultContainerValue.ArrayInstance)
                  {
                     locationParameter = DefaultFolderValue.ArrayInstance;
                  }
                  else if (_containers == DefaultFolderValue.ArrayInstance)
                  {
                     // The placeholder is already a folder default, so it is returned as it is,
                     // cast to its folder array type.
                     locationParameter = (DefaultFolderValue[])_containers;
                  }
                  else
                  {
                     // Any other placeholder type cannot be mapped to a folder and stops the
                     // getter.
                     throw new ArgumentException("Invalid Location default value: " + _containers.GetType().FullName);
                  }
               }
               else
               {
                  // This cast throws if any stored container is not a Folder. ValidLocationTypes
                  // admits only folders, which keeps that from happening.
                  locationParameter = Array.ConvertAll(_containers, input => (Folder) input);
               }
            }

            return locationParameter;
         }
         set { _containers = value; }
      }

      /// <summary>
      /// <para type="description">When you use NoRecursion paremeter, Get-Datacenter cmdlet retrieves only those
      /// datacenters which are direct children for the current version</para>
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
      [Parameter(ParameterSetName = LOCATION_PARAMETER_SET), ValidateNotNullOrEmpty]
      [Parameter(ParameterSetName = RELATED_OBJECT_PARAMETER_SET)]
      [ObnArgumentTransformation(typeof(Tag), Critical = true)]
      public Tag[] Tag { get; set; }

      /// <summary>
      /// <para type="description">Specifies the datacenters to get by their related virtual objects (folders, parent clusters, 
      /// vci objects). Accepts arrays and VI objects by value and by property name.</para>
      /// </summary>
      [Parameter(ParameterSetName = EXTERNAL_RELATED_OBJECT_PARAMETER_SET, Position = 0, Mandatory = true,
         ValueFromPipeline = true)]
      public DatacenterRelatedObjectBase[] RelatedObject { get; set; }

      /// <summary>
      /// Server is left out of ExternalRelatedObject, where the objects are resolved without
      /// picking a server.
      /// </summary>
      [Parameter(ParameterSetName = LOCATION_PARAMETER_SET)]
      [Parameter(ParameterSetName = RELATED_OBJECT_PARAMETER_SET)]
      [Parameter(ParameterSetName = "ById")]
      [ObnArgumentTransformation(typeof(VIServer), Critical = true)]
      public override VIServer[] Server { get; set; }

      #endregion

      #region Protected abstract members

      /// <summary>
      /// Datacenters can have only folders as parents, unlike clusters, which also accept a
      /// datacenter.
      /// </summary>
      protected override IEnumerable<Type> ValidLocationTypes
      {
         get { return new Type[] { typeof(Folder) }; }
      }

      protected override Type[] AffectedObjectTypes
      {
         get
         {
            return null;
         }
      }

      #endregion

      #region Constructors

      public GetDatacenter() : base()
      {
         _opName = ResourceHelper.ResourceService.GetString("Core_GetDatacenter_Ctor_OperationName");
      }

      #endregion

      #region base class override methods

      /// <summary>
      /// Works like the Get-Cluster version, with an extra Cluster step. Reading Location goes
      /// through the getter above, so it may add a default folder placeholder. For example, with
      /// Cluster and VMHost set, the name is "Cluster,VMHost".
      /// </summary>
      protected override void GetMoListFromCmdletParameter(out IList<VIObjectCoreInterop> moList, out string parameterName,
                                                            out bool isServerParameterObnOnly)
      {
         isServerParameterObnOnly = false;
         parameterName = "";
         var refs = new List<VIObjectCore>();
         if (!CommonUtil.IsEmpty(Location))
         {
            refs.AddRange(Location);
            parameterName = LOCATION_PARAMETER_SET;
         }
         if (_vm != null)
         {
            refs.AddRange(_vm);
            parameterName = parameterName + ",VM";
         }
         if (_cluster != null)
         {
            refs.AddRange(_cluster);
            parameterName = parameterName + ",Cluster";
         }
         if (_vmHost != null)
         {
            refs.AddRange(_vmHost);
            parameterName = parameterName + ",VMHost";
         }
         // Tag is checked for null only, because an explicitly empty array is still blocked by
         // validation on the Location set.
         if (Tag != null)
         {
            parameterName = parameterName + ",Tag";
            refs.AddRange(Tag);
         }

         // A null moList is returned when none of the object parameters holds any items.
         moList = refs.Count > 0 ? MoHelper.ConvertToVersion<VIObjectCoreInterop>(refs) : null;

         if (!string.IsNullOrEmpty(parameterName))
         {
            parameterName = parameterName.TrimStart(new char[] { ',' });
         }
      }

      /// <summary>
      /// Only DatacenterRelatedObject items produce output in the ExternalRelatedObject set; other
      /// related object types are skipped without any error.
      /// </summary>
      protected override void ProcessRecordErrorHandled()
      {
          if (ParameterSetName == EXTERNAL_RELATED_OBJECT_PARAMETER_SET)
          {
              foreach (var relatedObject in RelatedObject)
              {
                  var datacenterRelatedObj = relatedObject as DatacenterRelatedObject;
                  if (datacenterRelatedObj != null)
                  {
                      try
                      {
                          foreach (var d in datacenterRelatedObj.ToDatacenter())
                          {
                              WriteObject(d);
                          }
                      }
                      catch (VimException vimException)
                      {
                          // Errors are reported for each related object, so one lookup that fails
                          // does not cut the pipeline short.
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
      /// This overload is never reached, because parallel execution goes through CreateWorker.
      /// </summary>
      protected override List<ViCore.Interop.V1.Task.TaskInterop> DoWork(VIAutomation client, List<ViCore.Interop.V1.VIObjectCoreInterop> refs)
      {
         throw new NotImplementedException("The cmdlet logic is implemented in GetDatacenterWorker class");
      }

      /// <summary>
      /// Takes a copy of Name, Id and NoRecursion when the worker is created, so each connection's
      /// worker runs against a fixed set of filters.
      /// </summary>
      public CmdletWorker CreateWorker(ThreadSafeList outputSink, string connectionId, List<VIObjectCoreInterop> moList)
      {
         return new GetDatacenterWorker(outputSink, connectionId,
                              CommonUtil.DowncastList<VIObjectCoreInterop, ViCore.Interop.V1.VIObjectCoreInterop>(moList),
                              _name, _id, _noRecursion);
      }

      public void WriteOutput(object obj)
      {
         WriteObject(obj);
      }
      #endregion
   }
}
