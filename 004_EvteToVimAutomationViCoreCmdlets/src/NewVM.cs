/*
 * Implements the New-VM cmdlet, which creates a virtual machine in one of five ways: from scratch,
 * from a template, as a clone of existing VMs, by registering an existing VM file, or from a
 * content library item. Bound parameters are kept in private fields. Optional enum settings also
 * get a "Specified" flag, so an unset value is sent as null rather than as the enum's default.
 * TryValidateParameterListEx_OnProcessRecord checks parameter combinations and rewrites the
 * _resourceContainer, _host and _vApp fields that DoWork later reads. DoWork runs inside an
 * error-callback scope, picks one service call on client.VmService and returns the resulting
 * tasks.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Management.Automation;
using System.Text;
using EvteTo.VimAutomation.Sdk.Util10Ps.BaseCmdlet;
using EvteTo.VimAutomation.ViCore.Cmdlets.Commands.Framework.DefaultValue;
using EvteTo.VimAutomation.ViCore.Interop.V1;
using EvteTo.VimAutomation.ViCore.Interop.V1.ContentLibrary;
using EvteTo.VimAutomation.ViCore.Interop.V1.DatastoreManagement;
using EvteTo.VimAutomation.ViCore.Interop.V1.Host.Networking;
using EvteTo.VimAutomation.ViCore.Interop.V1.Inventory;
using EvteTo.VimAutomation.ViCore.Interop.V1.OSCustomization;
using EvteTo.VimAutomation.ViCore.Interop.V1.Service;
using EvteTo.VimAutomation.ViCore.Interop.V1.Service.Parameters;
using EvteTo.VimAutomation.ViCore.Interop.V1.Task;
using EvteTo.VimAutomation.ViCore.Interop.V1.VirtualDevice;
using EvteTo.VimAutomation.ViCore.Types.V1;
using EvteTo.VimAutomation.ViCore.Types.V1.Cluster;
using EvteTo.VimAutomation.ViCore.Types.V1.ContentLibrary;
using EvteTo.VimAutomation.ViCore.Types.V1.DatastoreManagement;
using EvteTo.VimAutomation.ViCore.Types.V1.Host;
using EvteTo.VimAutomation.ViCore.Types.V1.Host.Networking;
using EvteTo.VimAutomation.ViCore.Types.V1.Inventory;
using EvteTo.VimAutomation.ViCore.Types.V1.OSCustomization;
using EvteTo.VimAutomation.ViCore.Types.V1.VirtualDevice;
using EvteTo.VimAutomation.ViCore.Types.V1.VM;
using EvteTo.VimAutomation.ViCore.Util10;
using EvteTo.VimAutomation.ViCore.Util10.Common;
using EvteTo.VimAutomation.ViCore.Util10Ps.BaseCmdlet;
using EvteTo.VimAutomation.ViCore.Util10Ps.Provider;
using VimException = EvteTo.VimAutomation.Sdk.Types.V1.ErrorHandling.VimException.VimException;

namespace EvteTo.VimAutomation.ViCore.Cmdlets.Commands
{
   using ViExceptionHandler = Sdk.Util10.ErrorHandling.CustomErrorCallback;
   using EvteTo.VimAutomation.Sdk.Util10;
   using CoreServiceFactory = Sdk.Interop.V1.CoreServiceFactory;
   using ErrorCallbackScope = Sdk.Util10.ErrorHandling.ErrorCallbackScope;
   using ErrorHandling = EvteTo.VimAutomation.ViCore.Types.V1.ErrorHandling;
   using ExceptionHelper = EvteTo.VimAutomation.ViCore.Util10.ExceptionHelper;
   using SdkExceptionHelper = Sdk.Util10.ErrorHandling.ExceptionHelper;
   using SdkVIObjectCoreInterop = Sdk.Interop.V1.VIObjectCoreInterop;
   using Strings = Resources.Strings;
   using StringUtility = EvteTo.VimAutomation.Sdk.Util10.FormattingHelper;
   using VIConnection = Sdk.Types.V1.VIConnection;
   using VIObject = Sdk.Types.V1.VIObject;
   using VIObjectCoreInterop = EvteTo.VimAutomation.ViCore.Interop.V1.VIObjectCoreInterop;
   using VimErrorCategory = Sdk.Types.V1.ErrorHandling.VimException.ErrorCategory;
   using VimExceptionSeverity = Sdk.Types.V1.ErrorHandling.VimException.VimExceptionSeverity;

   /// <summary>
   /// ShouldProcess is called in DoWork, so -WhatIf and -Confirm are honoured at Medium impact; the
   /// default set is the from-scratch creation path.
   /// </summary>
   [Cmdlet(VerbsCommon.New, "VM", DefaultParameterSetName = DEFAULT_PARAMETER_SET, SupportsShouldProcess = true, ConfirmImpact = ConfirmImpact.Medium)]
   [OutputType(typeof(VirtualMachine))]
   public class NewVM : EvteTo.VimAutomation.ViCore.Util10Ps.BaseCmdlet.BaseCmdlet
   {
      /// <summary>
      /// DoWork compares only CLONEVM and CONTENTLIBRARYITEM against ParameterSetName; the template
      /// and register paths are chosen by checking Template and _vmFilePath instead.
      /// </summary>
      private const string DEFAULT_PARAMETER_SET = "DefaultParameterSet";
      private const string CLONEVM_PARAMETER_SET = "CloneVm";
      private const string TEMPLATE_PARAMETER_SET = "Template";
      private const string REGISTERVM_PARAMETER_SET = "RegisterVm";
      private const string CONTENTLIBRARYITEM_PARAMETER_SET = "FromContentLibraryItem";

      #region Cmdlet parameters

      /// <summary>
      /// Passed through to the template deploy, the clone call and NewVmParameters.Options; SDRS
      /// anti-affinity rules in it are checked against Datastore and existing disks during
      /// validation.
      /// </summary>
      [Parameter(ParameterSetName = TEMPLATE_PARAMETER_SET)]
      [Parameter(ParameterSetName = DEFAULT_PARAMETER_SET)]
      [Parameter(ParameterSetName = CLONEVM_PARAMETER_SET)]
      public AdvancedOption[] AdvancedOption
      {
         get { return _advancedOption; }
         set { _advancedOption = value; }
      }

      /// <summary>
      /// Backed by _host, which starts as DefaultVmHostValue.Instance rather than null; validation
      /// may move the host into _resourceContainer and clear _host.
      /// </summary>
      [ViParameter(Mandatory = false)]
      [ObnArgumentTransformation(typeof(VMHost))]
      [Alias("Host")]
      [Parameter(ValueFromPipeline = true, Position = 0)]
      [VmHostContextParameter]
      [ProviderContext(SearchUp = true)]
      public VMHost VMHost
      {
         get { return _host; }
         set { _host = value; }
      }

      /// <summary>
      /// Setting this raises _versionSpecified, so NewVmParameters.VMVersion stays null unless the
      /// user gave a version.
      /// </summary>
      [Parameter(ParameterSetName = DEFAULT_PARAMETER_SET)]
      public VMVersion Version
      {
         get { return _version; }
         set
         {
            _version = value;
            _versionSpecified = true;
         }
      }

      /// <summary>
      /// Mandatory only for the default and template sets; a clone with no Name reuses each source
      /// VM's name, while register and content library calls receive Name as given, possibly null.
      /// </summary>
      [Parameter(Mandatory = false, ParameterSetName = REGISTERVM_PARAMETER_SET)]
      [Parameter(ParameterSetName = CLONEVM_PARAMETER_SET, Mandatory = false)]
      [Parameter(ParameterSetName = DEFAULT_PARAMETER_SET, Mandatory = true)]
      [Parameter(ParameterSetName = TEMPLATE_PARAMETER_SET, Mandatory = true)]
      [Parameter(ParameterSetName = CONTENTLIBRARYITEM_PARAMETER_SET, Mandatory = false)]
      [ValidateNotNullOrEmpty]
      public string Name
      {
         get { return _name; }
         set { _name = value; }
      }

      /// <summary>
      /// Accepts a resource pool, vApp, host or cluster; the validation step decides how each of
      /// these kinds combines with VMHost and VApp, and rejects any other container type.
      /// </summary>
      [ViParameter(Mandatory = false)]
      [Alias("Pool")]
      [ProviderContext(SearchUp = false)]
      [ObnArgumentTransformation(typeof(ResourcePool), typeof(VApp), typeof(VMHost), typeof(Cluster), Critical = true)]
      [Parameter(ValueFromPipeline = true)]
      public VIContainer ResourcePool
      {
         get { return _resourceContainer; }
         set { _resourceContainer = value; }
      }

      /// <summary>
      /// Every assignment queues the obsolete warning; validation folds the value into
      /// _resourceContainer or rejects it when it conflicts with ResourcePool.
      /// </summary>
      [Obsolete("Use 'ResourcePool' instead.", false)]
      [ViParameter(Mandatory = false)]
      [ObnArgumentTransformation(typeof(VApp), Critical = true)]
      [Parameter(ValueFromPipeline = true, ParameterSetName = TEMPLATE_PARAMETER_SET)]
      [Parameter(ValueFromPipeline = true, ParameterSetName = REGISTERVM_PARAMETER_SET)]
      [Parameter(ValueFromPipeline = true, ParameterSetName = CLONEVM_PARAMETER_SET)]
      [Parameter(ValueFromPipeline = true, ParameterSetName = DEFAULT_PARAMETER_SET)]
      [ValidateNotNull]
      [ProviderContext(SearchUp = false)]
      public VApp VApp
      {
         get { return _vApp; }
         set
         {
            _vApp = value;
            RegisterObsoleteWarning(Strings.Core_NewVM_VApp_Obsolete, true);
         }
      }

      /// <summary>
      /// Starts as DefaultFolderValue.Instance and is passed unchanged to every creation path.
      /// </summary>
      [ViParameter(Mandatory = false)]
      [ObnArgumentTransformation(typeof(Folder))]
      [Parameter]
      [ProviderContext(SearchUp = false)]
      public Folder Location
      {
         get { return _location; }
         set { _location = value; }
      }

      /// <summary>
      /// May be a single datastore or a datastore cluster; an SDRS anti-affinity option in
      /// AdvancedOption requires the cluster form.
      /// </summary>
      [ViParameter(Mandatory = false)]
      [Parameter(ParameterSetName = DEFAULT_PARAMETER_SET)]
      [Parameter(ParameterSetName = TEMPLATE_PARAMETER_SET)]
      [Parameter(ParameterSetName = CLONEVM_PARAMETER_SET)]
      [Parameter(ParameterSetName = CONTENTLIBRARYITEM_PARAMETER_SET)]
      [ProviderContext(SearchUp = false)]
      [ObnArgumentTransformation(typeof(Datastore), typeof(DatastoreCluster), Critical = true)]
      [ValidateNotNullOrEmpty]
      public StorageResource Datastore
      {
         get { return _storage; }
         set { _storage = value; }
      }

      /// <summary>
      /// A non-null Template takes precedence over every other branch in DoWork.
      /// </summary>
      [ViParameter(Mandatory = true, ParameterSetName = TEMPLATE_PARAMETER_SET)]
      [ObnArgumentTransformation(typeof(Template), Critical = true)]
      [ValidateNotNull]
      [Parameter(Position = 1, Mandatory = true, ValueFromPipeline = true, ParameterSetName = TEMPLATE_PARAMETER_SET)]
      public Template Template
      {
         get { return _template; }
         set { _template = value; }
      }

      [ValidateRange(1L, long.MaxValue)]
      [Parameter(ParameterSetName = DEFAULT_PARAMETER_SET)]
      public long[] DiskMB
      {
         // Precedence: explicit sizes, then none at all when only DiskPath is given, then a
         // default single disk of 4 * 1024 = 4096 MB. An empty array counts as not given.
         get 
         {
            if (_diskMB != null && _diskMB.Length > 0)
            {
               return _diskMB;
            }
            // With DiskPath present and no sizes, null tells the creation request to attach the
            // listed disks and add no new ones.
            if(_diskPath != null && _diskPath.Length > 0)
            {
               return null;
            }

            return new long[] { 4 * 1024 };
         }
         set
         {
            _diskMBSpecified = true;
            _diskMB = value;
         }
      }

      /// <summary>
      /// Shares storage with DiskMB: both read and write _diskMB, so whichever is bound last wins;
      /// validation is told which of the two was specified.
      /// </summary>
      [ValidateRange(0, 9007199254740991)]
      [Parameter(ParameterSetName = DEFAULT_PARAMETER_SET)]
      public decimal[] DiskGB
      {
         get
         {
            decimal[] returnValue = null;
            // Reads the DiskMB property, not the field, so the 4096 MB default and the DiskPath
            // rule also apply to the GB view.
            if (DiskMB != null)
            {
               returnValue = new decimal[DiskMB.Length];
               for (int i = 0; i < DiskMB.Length; i++)
               {
                  returnValue[i] = UnitConverter.ConvertMBToGB(DiskMB[i]);
               }
            }

            return returnValue;
         }
         // Each GB value is converted to MB and written straight into _diskMB; a null array clears
         // it, and the DiskMB getter then falls back to its defaults.
         set
         {
            long[] convertedValue = null;
            if (value != null)
            {
               convertedValue = new long[value.Length];
               for (int i = 0; i < value.Length; i++)
               {
                  convertedValue[i] = UnitConverter.ConvertGBToMB(value[i]);
               }
            }

            // Additional work around, used to determine if the parameter was specified from the command line
            // or not (simpler then using reflection at this point :).
            _diskGBSpecified = true;

            // Set the converted value.
            _diskMB = convertedValue;
         }
      }

      /// <summary>
      /// Paths of existing disks; when given without sizes, the DiskMB getter returns null.
      /// </summary>
      [Parameter(ParameterSetName = DEFAULT_PARAMETER_SET)]
      public string[] DiskPath
      {
         get { return _diskPath; }
         set { _diskPath = value; }
      }

      /// <summary>
      /// _diskStorageFormatSpecified lets every path pass null when no format was chosen.
      /// </summary>
      [ValidateNotNull]
      [Parameter(ParameterSetName = TEMPLATE_PARAMETER_SET)]
      [Parameter(ParameterSetName = DEFAULT_PARAMETER_SET)]
      [Parameter(ParameterSetName = CLONEVM_PARAMETER_SET)]
      [Parameter(ParameterSetName = CONTENTLIBRARYITEM_PARAMETER_SET)]
      [Alias("StorageFormat")]
      public VirtualDiskStorageFormat DiskStorageFormat
      {
         get { return _diskStorageFormat; }
         set
         {
            _diskStorageFormat = value;
            _diskStorageFormatSpecified = true;
         }
      }

      /// <summary>
      /// Defaults to 256 MB from the field initializer; the flag feeds the MB/GB conflict check in
      /// validation.
      /// </summary>
      [Parameter(ParameterSetName = DEFAULT_PARAMETER_SET)]
      public long MemoryMB
      {
         get { return _memoryMB; }
         set
         {
            _memoryMBSpecified = true;
            _memoryMB = value;
         }
      }

      /// <summary>
      /// Stored in MB like MemoryMB: the getter converts the current MB value, and the setter
      /// overwrites _memoryMB and raises its own flag for the unit check.
      /// </summary>
      [Parameter(ParameterSetName = DEFAULT_PARAMETER_SET)]
      public decimal MemoryGB
      {
         get { return UnitConverter.ConvertMBToGB(MemoryMB); }
         set
         {
            // Additional work around, used to determine if the parameter was specified from the command line
            // or not.
            _memoryGBSpecified = true;

            _memoryMB = UnitConverter.ConvertGBToMB(value);
         }
      }

      /// <summary>
      /// Defaults to 1 from the field initializer and is sent as CpuCount in the from-scratch
      /// request.
      /// </summary>
      [ValidateRange(1, int.MaxValue)]
      [Parameter(ParameterSetName = DEFAULT_PARAMETER_SET)]
      public int NumCpu
      {
         get { return _numCPU; }
         set { _numCPU = value; }
      }

      [Parameter(ParameterSetName = DEFAULT_PARAMETER_SET)]
      public SwitchParameter Floppy
      {
         get { return _floppy; }
         set { _floppy = value; }
      }

      [Parameter(ParameterSetName = DEFAULT_PARAMETER_SET)]
      public SwitchParameter CD
      {
         get { return _cd; }
         set { _cd = value; }
      }

      /// <summary>
      /// Used only in the from-scratch request and in the confirmation message.
      /// </summary>
      [Parameter(ParameterSetName = DEFAULT_PARAMETER_SET)]
      public string GuestId
      {
         get { return _guestId; }
         set { _guestId = value; }
      }

      [Parameter(ParameterSetName = DEFAULT_PARAMETER_SET)]
      public string AlternateGuestName
      {
         get { return _alternateGuestName; }
         set { _alternateGuestName = value; }
      }

      /// <summary>
      /// Network names for the new VM's adapters; validation rejects giving both this and
      /// Portgroup.
      /// </summary>
      [Parameter(ParameterSetName = DEFAULT_PARAMETER_SET)]
      public string[] NetworkName
      {
         get { return _networkName; }
         set { _networkName = value; }
      }

      /// <summary>
      /// Alternative to NetworkName; converted to interop objects for NewVmParameters.Portgroup.
      /// </summary>
      [Parameter(ParameterSetName = DEFAULT_PARAMETER_SET)]
      [ObnArgumentTransformation(typeof(VirtualPortGroupBase), Critical = true)]
      [ValidateNotNullOrEmpty]
      public VirtualPortGroupBase[] Portgroup { get; set; }

      /// <summary>
      /// Bindable only in the template and clone sets, though the from-scratch request also
      /// forwards whatever value the property holds.
      /// </summary>
      [ObnArgumentTransformation(typeof(OSCustomizationSpec), Critical = true)]
      [Parameter(ParameterSetName = TEMPLATE_PARAMETER_SET)]
      [Parameter(ParameterSetName = CLONEVM_PARAMETER_SET)]
      public OSCustomizationSpec OSCustomizationSpec
      {
         get { return _osCustomizationSpec; }
         set { _osCustomizationSpec = value; }
      }

      /// <summary>
      /// The Specified flag makes this nullable in every service call, so HA keeps its own default
      /// when the parameter is omitted.
      /// </summary>
      [Parameter]
      public HARestartPriority HARestartPriority
      {
         get { return _haRestartPriority; }
         set
         {
            _haRestartPriority = value;
            _haRestartPrioritySpecified = true;
         }
      }

      /// <summary>
      /// Handled like HARestartPriority: passed as null unless the parameter was set.
      /// </summary>
      [Parameter]
      public HAIsolationResponse HAIsolationResponse
      {
         get { return _haIsolationResponse; }
         set
         {
            _haIsolationResponse = value;
            _haIsolationResponseSpecified = true;
         }
      }

      /// <summary>
      /// Handled like the HA settings: passed as null unless the parameter was set.
      /// </summary>
      [Parameter]
      public DrsAutomationLevel DrsAutomationLevel
      {
         get { return _drsAutomationLevel; }
         set
         {
            _drsAutomationLevel = value;
            _drsAutomationLevelSpecified = true;
         }
      }

      /// <summary>
      /// A non-empty path selects the register branch, but only when no Template was given.
      /// </summary>
      [Parameter(Mandatory = true, ParameterSetName = REGISTERVM_PARAMETER_SET)]
      [ValidateNotNullOrEmpty]
      public string VMFilePath
      {
         get { return _vmFilePath; }
         set { _vmFilePath = value; }
      }

      /// <summary>
      /// Sent to the from-scratch request only, as null unless the parameter was set.
      /// </summary>
      [ValidateNotNullOrEmpty]
      [Parameter(ParameterSetName = DEFAULT_PARAMETER_SET)]
      public VMSwapfilePolicy VMSwapfilePolicy
      {
         get { return _vmSwapfilePolicy; }
         set
         {
            _vmSwapfilePolicy = value;
            _vmSwapfilePolicySpecified = true;
         }
      }

      /// <summary>
      /// Selects DeployContentLibraryTemplate and is also added to the object list used to resolve
      /// connections.
      /// </summary>
      [ViParameter(Mandatory = true, ParameterSetName = CONTENTLIBRARYITEM_PARAMETER_SET)]
      [ObnArgumentTransformation(typeof(ContentLibraryItem))]
      [Parameter(Mandatory = true, ValueFromPipeline = true, Position = 1, ParameterSetName = CONTENTLIBRARYITEM_PARAMETER_SET)]
      public ContentLibraryItem ContentLibraryItem { get; set; }

      /// <summary>
      /// Must be paired with ReferenceSnapshot; validation throws if only one of the two is
      /// present.
      /// </summary>
      [Parameter(ParameterSetName = CLONEVM_PARAMETER_SET)]
      public SwitchParameter LinkedClone { get; set; }

      [ObnArgumentTransformation(typeof(Snapshot), Critical = true, ContextPrincipalName = "VM")]
      [Parameter(ParameterSetName = CLONEVM_PARAMETER_SET)]
      [ValidateNotNull]
      public Snapshot ReferenceSnapshot { get; set; }

      /// <summary>
      /// Also feeds ConnectionListFromParameter below.
      /// </summary>
      [ObnArgumentTransformation(typeof(VIServer), Critical=true)]
      [Parameter]
      public VIServer[] Server
      {
         get { return _server; }
         set { _server = value; }
      }

      /// <summary>
      /// Builds the connection list from Server on each read.
      /// </summary>
      public override List<VIConnection> ConnectionListFromParameter => GetConnectionListFromParameter(Server);

      /// <summary>
      /// ShouldRunAsync returns the same field, so DoWork's use of RunAsync and of ShouldRunAsync
      /// is interchangeable.
      /// </summary>
      [Parameter]
      public SwitchParameter RunAsync
      {
         get { return _runAsync; }
         set { _runAsync = value; }
      }

      /// <summary>
      ///    Indicates if this cmdlet should be executed asynchronously
      /// </summary>
      protected override bool ShouldRunAsync
      {
         get
         {
            return _runAsync;
         }
      }

      /// <summary>
      /// Stored in _description and passed to every path except the content library deploy.
      /// </summary>
      [Parameter(ParameterSetName = CLONEVM_PARAMETER_SET)]
      [Parameter(ParameterSetName = DEFAULT_PARAMETER_SET)]
      [Alias("Description")]
      [Parameter(ParameterSetName = TEMPLATE_PARAMETER_SET)]
      [Parameter(ParameterSetName = REGISTERVM_PARAMETER_SET)]
      public string Notes
      {
         get { return _description; }
         set { _description = value; }
      }

      /// <summary>
      /// Source VMs for cloning; each one becomes a separate clone task.
      /// </summary>
      [ObnArgumentTransformation(typeof(VirtualMachine))]
      [Parameter(Mandatory = true, ValueFromPipeline = true, ParameterSetName = CLONEVM_PARAMETER_SET)]
      [ViParameter(Mandatory = true)]
      public VirtualMachine[] VM
      {
         get { return _vm; }
         set { _vm = value; }
      }

      #endregion

      #region IVimBehavior (implementation)

      /// <summary>
      ///    Returns a list of VIObject by the provided cmdlet parameter.
      /// </summary>
      /// <param name="moList">Output List of VIObject</param>
      /// <param name="parameterName">UI parameter name which holds the list</param>
      /// <param name="isServerParameterObnOnly">Determines if the "Server" parameter accepts object name only values.</param>
      protected override void GetMoListFromCmdletParameter(out IList<SdkVIObjectCoreInterop> moList, out string parameterName, out bool isServerParameterObnOnly)
      {
         // Gathers the inventory objects whose connections the base class resolves. At most one of
         // ResourcePool or VMHost is added, with ResourcePool winning, followed by every source VM
         // and the content library item.
         var givenObjects = new List<VIObject>();
         if (ResourcePool != null)
         {
            givenObjects.Add(ResourcePool);
         }
         else if (VMHost != null)
         {
            givenObjects.Add(VMHost);
         }

         if (VM != null)
         {
            givenObjects.AddRange(VM);
         }

         if(ContentLibraryItem != null)
         {
            givenObjects.Add(ContentLibraryItem);
         }
         
         // The VMHost name is reported as the parameter, and the Server parameter is declared to
         // take names only.
         moList = MoHelper.ConvertToVersion<SdkVIObjectCoreInterop>(givenObjects);
         parameterName = nameof(VMHost);
         isServerParameterObnOnly = true;
      }

      /// <summary>
      ///    Defines the error handler method that will be called in case a terminating error occurs.
      /// </summary>
      /// <param name="error">The error reported from the Core.</param>
      private bool ErrorCallback(VimException error)
      {
         // Duplicate names, hosts outside a cluster, missing objects and the specific
         // customization-validation InvalidArgument are written as non-terminating errors, so
         // other work, such as cloning further VMs, can go on. Any other error becomes a
         // distributed terminating error. Returning true reports the error as handled.
         if (error is ErrorHandling.DuplicateName ||
             error is ErrorHandling.NotInClusterException ||
             error is ErrorHandling.ManagedObjectNotFound ||
             (error is ErrorHandling.InvalidArgument && error.ErrorId == "ViCore_VmServiceImpl_TryValidateCustomization"))
         {
            _messageHelper.WriteNonTerminatingError(error);
         }
         else
         {
            throw SdkExceptionHelper.MakeDistributedTerminatingError(error);
         }

         return true;
      }

      /// <summary>
      /// The list of viObject types that could be affected by this operation
      /// </summary>
      protected override Type[] AffectedObjectTypes => new[] { typeof(VirtualMachine) };

      /// <summary>
      /// Checks first that a target cluster has hosts, and throws before any confirmation prompt if
      /// it does not. Then, under the error callback and after ShouldProcess, it submits one task,
      /// or one per source VM when cloning. Branch order: template, register file, clone set,
      /// content library set, otherwise a new VM. Declined confirmation or a filtered error returns
      /// a shorter or empty list.
      /// </summary>
      protected override List<TaskInterop> DoWork(VIAutomation client, List<VIObjectCoreInterop> moList)
      {
         var taskList = new List<TaskInterop>();

         // Validate cluster contains vmhosts
         if (_resourceContainer is ClusterInterop rpAsCluster)
         {
            // Reads the field after validation has normalized it, so a cluster reached through any
            // parameter is checked here.
            if (!client.ComputeResourceService.ClusterContainsVmHosts(rpAsCluster))
            {
               throw ExceptionHelper.NewInvalidArgument("ViCore_NewVm_ClusterDoesNotContainAnyVmHosts", nameof(ResourcePool), rpAsCluster.Name);
            }
         }

         // Scoping the callback keeps the non-terminating filtering limited to this cmdlet's calls
         // and restores the previous handler when disposed.
         using (new ErrorCallbackScope(new ViExceptionHandler(ErrorCallback)))
         {
            // Confirm the changes
            if (ShouldProcess(ResourceHelper.ResourceService.GetString("Core_NewVm_DoWork_ActionMessage"), FormatShouldProcessMessage(), ResourceHelper.ResourceService.GetString("Core_NewVm_DoWork_ActionCaption")))
            {
               try
               {
                  // Tested before the parameter set name, so a bound Template always means
                  // deployment.
                  if (Template != null)
                  {
                     // Submit the deployVm task.
                     taskList.Add(
                        client.VmService.NewVM(
                           MoHelper.ConvertToVersion<TemplateInterop>(Template),
                           MoHelper.ConvertToVersion<VMHostInterop>(VMHost), 
                           Name,
                           MoHelper.ConvertToVersion<VIContainerInterop>(_resourceContainer),
                           MoHelper.ConvertToVersion<FolderInterop>(Location),
                           MoHelper.ConvertToVersion<StorageResourceInterop>(Datastore),
                           _diskStorageFormatSpecified ? (VirtualDiskStorageFormat?)DiskStorageFormat : null,
                           MoHelper.ConvertToVersion<OSCustomizationSpecInterop>(OSCustomizationSpec),
                           _allowNested,
                           RunAsync,
                           _description,
                           _haRestartPrioritySpecified ? (HARestartPriority?)_haRestartPriority : null,
                           _haIsolationResponseSpecified ? (HAIsolationResponse?)_haIsolationResponse : null,
                           _drsAutomationLevelSpecified ? (DrsAutomationLevel?)_drsAutomationLevel : null,
                           _advancedOption));
                  }
                  else if (!string.IsNullOrEmpty(_vmFilePath))
                  {
                     // Register VM.
                     taskList.Add(
                        client.VmService.RegisterVM(
                           _vmFilePath,
                           Name,
                           _description,
                           MoHelper.ConvertToVersion<FolderInterop>(Location),
                           MoHelper.ConvertToVersion<VIContainerInterop>(ResourcePool),
                           MoHelper.ConvertToVersion<VMHostInterop>(VMHost),
                           _haRestartPrioritySpecified ? (HARestartPriority?)_haRestartPriority : null,
                           _haIsolationResponseSpecified ? (HAIsolationResponse?)_haIsolationResponse : null,
                           _drsAutomationLevelSpecified ? (DrsAutomationLevel?)_drsAutomationLevel : null,
                           ShouldRunAsync));
                  }
                  else
                  {
                     // A clone issues one CloneVm per source; moList entries that are not
                     // VirtualMachine are skipped by the type check below.
                     if (ParameterSetName == CLONEVM_PARAMETER_SET)
                     { 
                        // VM Clone.
                        foreach (VIObjectInterop sourceVm in moList)
                        {
                           if (sourceVm is VirtualMachine)
                           {
                              // Each clone has its own try, so an error that the callback treats
                              // as non-terminating for one source VM does not stop the clones that
                              // follow.
                              try
                              {
                                 taskList.Add(client.VmService.CloneVm(
                                    Name ?? sourceVm.Name,
                                    _description,
                                    MoHelper.ConvertToVersion<VMHostInterop>(VMHost),
                                    MoHelper.ConvertToVersion<VIContainerInterop>(ResourcePool),
                                    MoHelper.ConvertToVersion<FolderInterop>(Location),
                                    MoHelper.ConvertToVersion<StorageResourceInterop>(Datastore),
                                    _diskStorageFormatSpecified ? (VirtualDiskStorageFormat?)DiskStorageFormat : null,
                                    MoHelper.ConvertToVersion<OSCustomizationSpecInterop>(OSCustomizationSpec),
                                    RunAsync,
                                    (VirtualMachineInterop)sourceVm,
                                    _advancedOption,
                                    LinkedClone,
                                    ReferenceSnapshot));
                              }
                              catch (ErrorHandling.InvalidArgument invalidArgEx)
                              {
                                 // NOTE: Ignoring the exception because the error callback will handle filtered errors and rethrow the exception otherwise.
                                 CoreServiceFactory.CoreService.ErrorService.ProcessError(invalidArgEx);
                              }
                              catch (VimException vex)
                              {
                                 // NOTE: Ignoring the exception because the error callback will handle filtered errors and rethrow the exception otherwise.
                                 CoreServiceFactory.CoreService.ErrorService.ProcessError(vex);
                              }
                           }
                        }
                     }
                     else if(ParameterSetName == CONTENTLIBRARYITEM_PARAMETER_SET)
                     {
                        // VM Deployment from content library item
                        taskList.Add(client.VmService.DeployContentLibraryTemplate(MoHelper.ConvertToVersion<ContentLibraryItemInterop>(ContentLibraryItem),
                           MoHelper.ConvertToVersion<VMHostInterop>(VMHost),
                           Name,
                           MoHelper.ConvertToVersion<VIContainerInterop>(_resourceContainer),
                           MoHelper.ConvertToVersion<FolderInterop>(Location),
                           MoHelper.ConvertToVersion<StorageResourceInterop>(Datastore),
                           _diskStorageFormatSpecified ? (VirtualDiskStorageFormat?)DiskStorageFormat : null,
                           ShouldRunAsync,
                           _haRestartPrioritySpecified ? (HARestartPriority?)_haRestartPriority : null,
                           _haIsolationResponseSpecified ? (HAIsolationResponse?)_haIsolationResponse : null,
                           _drsAutomationLevelSpecified ? (DrsAutomationLevel?)_drsAutomationLevel : null,
                           typeof(VirtualMachine)));
                     }
                     else
                     {
                        // VM creation
                        var request = new NewVmParameters
                        {
                           Host = MoHelper.ConvertToVersion<VMHostInterop>(VMHost),
                           Name = Name,
                           ResourceContainer = MoHelper.ConvertToVersion<VIContainerInterop>(ResourcePool),
                           Location = MoHelper.ConvertToVersion<FolderInterop>(Location),
                           Datastore = MoHelper.ConvertToVersion<StorageResourceInterop>(Datastore),
                           DiskSizes = DiskMB,
                           DiskPaths = DiskPath,
                           DiskStorageFormat = _diskStorageFormatSpecified ? (VirtualDiskStorageFormat?)DiskStorageFormat : null,
                           MemorySize = MemoryMB,
                           CpuCount = NumCpu,
                           HasFloppy = Floppy,
                           HasCD = CD,
                           GuestId = GuestId,
                           AlternateGuestName = _alternateGuestName,
                           Networks = NetworkName,
                           Customization = MoHelper.ConvertToVersion<OSCustomizationSpecInterop>(OSCustomizationSpec),
                           AllowNested = _allowNested,
                           IsRequestedAsync = ShouldRunAsync,
                           Description = _description,
                           HaRestartPriority = _haRestartPrioritySpecified ? (HARestartPriority?)_haRestartPriority : null,
                           HaIsolationResponse = _haIsolationResponseSpecified ? (HAIsolationResponse?)_haIsolationResponse : null,
                           DrsAutomationLevel = _drsAutomationLevelSpecified ? (DrsAutomationLevel?)_drsAutomationLevel : null,
                           VMSwapfilePolicy = _vmSwapfilePolicySpecified ? (VMSwapfilePolicy?)_vmSwapfilePolicy  : null,
                           VMVersion = _versionSpecified ? (VMVersion?)_version : null,
                           Options = _advancedOption,
                           Portgroup = MoHelper.ConvertToVersion<VirtualPortGroupBaseInterop>(Portgroup)
                        };

                        taskList.Add(client.VmService.NewVM(request));
                     }
                  }
               }
               catch (VimException vex)
               {
                  // NOTE: Ignoring the exception because the error callback will handle filtered errors and rethrow the exception otherwise.
                  CoreServiceFactory.CoreService.ErrorService.ProcessError(vex);
               }
            }

            // Return the task list
            return taskList;
         }
         
      }
      #endregion

      #region ICmdletParameterValidator (implementation)

      /// <summary>
      /// Runs these checks in order and throws on the first failure: MB/GB conflicts, host state,
      /// LinkedClone/snapshot pairing, SDRS datastore cluster, resource container normalization,
      /// network exclusivity and anti-affinity disk ids. Returns true when all pass. The container
      /// rewrite here determines what DoWork sends as host and resource pool.
      /// </summary>
      protected override bool TryValidateParameterListEx_OnProcessRecord()
      {
         // Validate values.
         SharedParameterHelper.TryValidateUnits(_diskMBSpecified, nameof(DiskMB), _diskGBSpecified, nameof(DiskGB));
         // Each call receives both flags so it can tell when the MB and GB forms of the same value
         // were both given.
         SharedParameterHelper.TryValidateUnits(_memoryMBSpecified, nameof(MemoryMB), _memoryGBSpecified, nameof(MemoryGB));

         // Ensures the target host is in an acceptable state before any task is built.
         if (_host != null)
         {
            // Check if a host is in the proper state.
            SharedParameterHelper.VerifyVmHostState(
               MoHelper.ConvertToVersion<VMHostInterop>(_host), default(VMHostState));
         }

         // Exclusive check: -LinkedClone without a snapshot throws, and a snapshot without
         // -LinkedClone throws the same error.
         if (LinkedClone && ReferenceSnapshot == null || !LinkedClone && ReferenceSnapshot != null)
         {
            throw ExceptionHelper.NewInvalidArgument("ViCore_NewVM_RequiredReferenceSnapshot", nameof(ReferenceSnapshot));
         }

         // Either SDRS anti-affinity rule needs Datastore to be a DatastoreCluster; a single
         // datastore or no value fails here.
         if (!CommonUtil.IsEmpty(_advancedOption))
         {
            // Datastore Cluster (as an object) cannot be passed to the SdrsVMAntiAffinityRule
            if (Array.Exists(_advancedOption, option => option is SdrsVMAntiAffinityRule) ||
                Array.Exists(_advancedOption, option => option is SdrsVMDiskAntiAffinityRule))
            {
               if (!(_storage is DatastoreCluster))
               {
                  throw new ErrorHandling.InvalidArgument("Core_NewVm_TryValidateParameterList_OnProcessRecord_InvalidSdrsArguments",
                                                          VimErrorCategory.InvalidArgument,
                                                          Strings.Core_NewHardDisk_TryValidateParameterList_OnProcessRecord_DatastoreClusterNotSpecified,
                                                          VimExceptionSeverity.Error,
                                                          null, null, null, null, null, null, null);
               }
            }
         }

         // Collapses ResourcePool, VApp and VMHost into one container. Example: ResourcePool
         // resolves to host H1 and the piped VMHost is also H1, so the Uids match, _host is
         // cleared and H1 stays as the container. A piped H2 throws instead.
         if (_resourceContainer == null)
         {
            if (_vApp != null)
            {
               _resourceContainer = _vApp;
            }
            else if (_host != null)
            {
               // This case if only required so Location parameter has some default value.
               _resourceContainer = _host;
               // The host now serves as the container, so clearing _host stops it from being
               // passed twice.
               _host = null;
            }
         }
         else if (_resourceContainer is VMHost)
         {
            if (_host != null)
            {
               // _host VMHost can only be specified from the FROM pipeline case, so it has to be
               // the same as the destination resource pool included in the obn.
               // In this case we assign only the resource pool (included in the _resourceContainer) leaving _host empty.
               if (_host.Uid == _resourceContainer.Uid)
               {
                  _host = null;
               }
               else
               {
                  throw ExceptionHelper.NewInvalidArgument("ViCore_NewVM_TwoHostsPassedAsArguments", nameof(VMHost));
               }
            }

            // Keeps the host as the placement host and makes the vApp the resource container.
            if (_vApp != null)
            {
               // VMHost is only obn that is possible for _resourceContainer in this case.
               _host = _resourceContainer as VMHost;
               _resourceContainer = _vApp;
            }
         }
         else if (_resourceContainer is VApp)
         {
            // A vApp matching the container by Uid is dropped as a duplicate; a different vApp
            // conflicts and throws.
            if (_vApp != null)
            {
               // _vApp VApp can only be specified from the FROM pipeline case, so it has to be
               // the same as the destination vApp included in the obn.
               // In this case we assign only the resource pool (included in the _resourceContainer) leaving _vApp empty.
               if (_vApp.Uid == _resourceContainer.Uid)
               {
                  _vApp = null;
               }
               else
               {
                  throw ExceptionHelper.NewInvalidArgument("ViCore_NewVM_DoWork_BothRPAndVAppSpecified", nameof(VApp));
               }
            }
         }
         else if (_resourceContainer is Cluster)
         {
            // This case never happens except in the "Clone from VM case".
            
            if(_vApp !=null)
            {
               // An explicit vApp replaces the cluster as the container.
               _resourceContainer = _vApp;
            }
         }
         else if (_resourceContainer is ResourcePool)
         {
            if (_vApp != null)
            {
               throw ExceptionHelper.NewInvalidArgument("ViCore_NewVM_DoWork_BothRPAndVAppSpecified", nameof(VApp));
            }
         }
         else
         {
            // Any container type not handled above is rejected.
            throw ExceptionHelper.NewInvalidArgument("ViCore_NewVM_InvalidResourcePool", nameof(ResourcePool));
         }

         if (_resourceContainer == null)
         {
            // Reached when no container could be derived from ResourcePool, VApp or VMHost.
            throw ExceptionHelper.NewInvalidArgument("ViCore_NewVM_NoResourcePoolSpecified", nameof(ResourcePool));
         }

         // Network and Portgroup Validation
         if (Portgroup != null && NetworkName != null)
         {
            // The two parameters describe the same network adapters, so only one may be given.
            throw ExceptionHelper.NewInvalidArgument("ViCore_NewVM_BothNetworkAndPortgroupSpecified", nameof(Portgroup));
         }

         // Hard disk anti affinity AdvancedOption option has to contain disk id only pointing to an existing hard disk at the vm
         if (!CommonUtil.IsEmpty(_advancedOption))
         {
            // Each DiskIdentifier in a disk anti-affinity rule must match, case-insensitively, the
            // name of an existing hard disk on every source VM in the clone set or on the
            // template. Other sets are not checked.
            foreach (AdvancedOption ao in _advancedOption)
            {
               SdrsVMDiskAntiAffinityRule accoa = ao as SdrsVMDiskAntiAffinityRule;
               if (accoa != null)
               {
                  if (ParameterSetName == CLONEVM_PARAMETER_SET)
                  {
                     foreach (var vm in _vm)
                     {
                        foreach (string diskId in accoa.DiskIdentifier)
                        {
                           // Queries the disks of the current source VM through that VM's own
                           // client connection.
                           HardDiskInterop[] disks = MoHelper.ConvertToVersion<VirtualMachineInterop>(vm).Client.VirtualDeviceService.GetVirtualHardDisk(new[] { vm.Id }).ToArray();
                           bool diskExist = Array.Exists(disks, hd => hd.Name.Equals(diskId, StringComparison.InvariantCultureIgnoreCase));
                           if (!diskExist)
                           {
                              throw new ErrorHandling.InvalidArgument("ViCore_NewVM_TryValidateParameterList_OnProcessRecord_InvalidDiskId",
                                                                      VimErrorCategory.InvalidArgument,
                                                                      string.Format(Strings.ViCore_NewVM_TryValidateParameterList_OnProcessRecord_InvalidDiskId, diskId),
                                                                      VimExceptionSeverity.Error,
                                                                      ao, null, null, null, null, null, null);
                           }
                        }
                     }
                  }
                  else if (ParameterSetName == TEMPLATE_PARAMETER_SET)
                  {
                     // Reads the template's disks once, through the template's client, before
                     // checking every identifier.
                     List<HardDiskInterop> disks = MoHelper.ConvertToVersion<TemplateInterop>(Template).Client.VirtualDeviceService.GetVirtualHardDisk(new[] { Template.Uid }).ToList();

                     foreach (string diskId in accoa.DiskIdentifier)
                     {
                        bool diskExist = disks.Exists(hd => hd.Name.Equals(diskId, StringComparison.InvariantCultureIgnoreCase));
                        if (!diskExist)
                        {
                           throw new ErrorHandling.InvalidArgument("ViCore_NewVM_TryValidateParameterList_OnProcessRecord_InvalidDiskId",
                                                                   VimErrorCategory.InvalidArgument,
                                                                   string.Format(Strings.ViCore_NewVM_TryValidateParameterList_OnProcessRecord_InvalidDiskId, diskId),
                                                                   VimExceptionSeverity.Error,
                                                                   ao, null, null, null, null, null, null);
                        }
                     }

                  }
               }
            }
         }

         return true;
      }

      /// <summary>
      /// Uses the properties rather than the fields, so the confirmation text shows defaults such
      /// as the 4096 MB disk.
      /// </summary>
      private string FormatShouldProcessMessage()
      {
         return FormatShouldProcessMessage(Name, DiskMB, DiskPath, MemoryMB, NumCpu, GuestId, NetworkName);
      }

      /// <summary>
      /// Appends one line per value that is present; empty names and arrays and non-positive
      /// numbers are omitted. Example: name "web01" with defaults adds Name, DiskMB with the 4096
      /// list, MemoryMB: 256MB and NumCPU: 1.
      /// </summary>
      private static string FormatShouldProcessMessage(string name, long[] diskSizes, string[] diskPaths, long memorySize, int cpuCount, string guestId, string[] networkNames)
      {
         var sb = new StringBuilder(ResourceHelper.ResourceService.GetString("Core_NewVm_ShouldProcessMessage"));

         if (!string.IsNullOrEmpty(name))
         {
            sb.AppendFormat("\t\nName: {0}", name);
         }

         if (diskSizes != null && diskSizes.Length > 0)
         {
            sb.AppendFormat("\t\nDiskMB: {0}", StringUtility.EnumerableToString(diskSizes));
         }

         if (diskPaths != null && diskPaths.Length > 0)
         {
            sb.AppendFormat("\t\nDiskPath: {0}", string.Join(", ", diskPaths));
         }

         if (memorySize > 0)
         {
            sb.AppendFormat("\t\nMemoryMB: {0}MB", memorySize);
         }

         if (cpuCount > 0)
         {
            sb.AppendFormat("\t\nNumCPU: {0}", cpuCount);
         }

         if (!string.IsNullOrEmpty(guestId))
         {
            sb.AppendFormat("\t\nGuestId: {0}", guestId);
         }

         if (networkNames != null && networkNames.Length > 0)
         {
            sb.AppendFormat("\t\nNetworks: {0}", string.Join(", ", networkNames));
         }

         return sb.ToString();
      }

      #endregion
      #region css data members

      /// <summary>
      /// The bool fields ending in "Specified" record whether a setter ran, because the enum
      /// defaults cannot be told apart from explicit values.
      /// </summary>
      private EvteTo.VimAutomation.ViCore.Types.V1.AdvancedOption[] _advancedOption;
      private string _name;
      private EvteTo.VimAutomation.ViCore.Types.V1.DatastoreManagement.StorageResource _storage;
      private EvteTo.VimAutomation.ViCore.Types.V1.Inventory.Template _template;
      private long[] _diskMB;
      private string[] _diskPath;
      private bool _floppy;
      private VirtualDiskStorageFormat _diskStorageFormat;
      private bool _diskStorageFormatSpecified;
      private bool _cd;
      private string _guestId;
      private string[] _networkName;
      private bool _allowNested;
      private OSCustomizationSpec _osCustomizationSpec;
      private string _description;
      private string _alternateGuestName;
      private HARestartPriority _haRestartPriority;
      private bool _haRestartPrioritySpecified;
      private HAIsolationResponse _haIsolationResponse;
      private bool _haIsolationResponseSpecified;
      private DrsAutomationLevel _drsAutomationLevel;
      private bool _drsAutomationLevelSpecified;
      private string _vmFilePath;
      private VirtualMachine[] _vm;
      private VMSwapfilePolicy _vmSwapfilePolicy;
      private bool _vmSwapfilePolicySpecified;
      private VMVersion _version;
      private bool _versionSpecified;
      private bool _diskMBSpecified;
      private bool _diskGBSpecified;
      private bool _memoryMBSpecified;
      private bool _memoryGBSpecified;

      private VIServer[] _server;
      private bool _runAsync;

      /// <summary>
      /// These start from DefaultValue instances instead of null; validation and DoWork test them
      /// with null and type checks.
      /// </summary>
      private VMHost _host = DefaultVmHostValue.Instance;
      private VApp _vApp = DefaultVAppValue.Instance;
      private Folder _location = DefaultFolderValue.Instance;
      /// <summary>
      /// Defaults used when MemoryMB/MemoryGB and NumCpu are not given.
      /// </summary>
      private long _memoryMB = 256;
      private int _numCPU = 1;
      private VIContainer _resourceContainer = DefaultContainerValue.Instance;
      #endregion

      /// <summary>
      /// Gives _parameterBackupHelper a skip list made up of the unit-converted properties and the
      /// properties tracked by a Specified flag.
      /// </summary>
      public NewVM()
      {
         _parameterBackupHelper.SetPropertySkipList("DiskGB",
                                                    "DiskMB",
                                                    "MemoryMB",
                                                    "MemoryGB",
                                                    "DiskStorageFormat",
                                                    "HARestartPriority",
                                                    "HAIsolationResponse",
                                                    "DrsAutomationLevel",
                                                    "VMSwapfilePolicy",
                                                    "Version");
      }
   }
}
