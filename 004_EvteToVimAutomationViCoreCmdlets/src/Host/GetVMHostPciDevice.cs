using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Management.Automation;
using EvteTo.VimAutomation.Sdk.Util10;
using EvteTo.VimAutomation.Sdk.Util10Ps.BaseCmdlet;
using EvteTo.VimAutomation.ViCore.Interop.V1;
using EvteTo.VimAutomation.ViCore.Interop.V1.Inventory;
using EvteTo.VimAutomation.ViCore.Interop.V1.Task;
using EvteTo.VimAutomation.ViCore.Types.V1;
using EvteTo.VimAutomation.ViCore.Types.V1.Host;
using EvteTo.VimAutomation.ViCore.Types.V1.Inventory;

namespace EvteTo.VimAutomation.ViCore.Cmdlets.Commands.Host
{
   /// <summary>
   /// <para type="synopsis">Gets VMHostPciDevice objects associated with specified 
   /// ESX hosts.</para>
   /// </summary>
   ///
   /// <para type="description">The Get-VMHostPciDevice cmdlet returns information about the 
   /// PCI devices in a host.</para>
   ///
   /// <example>
   ///   <code>PS C:\> Get-VMHostPciDevice -VMHost host1</code>
   ///   <para>Retrieves the PCI devices on host1.</para>
   /// </example>
   /// <example>
   ///   <code>PS C:\> Get-VMHost host1 | Get-VMHostPciDevice</code>
   ///   <para>Retrieves the PCI devices on host1.</para>
   /// </example>
   /// <example>
   ///   <code>PS C:\> Get-VMHostPciDevice -Name beef -VMHost host1</code>
   ///   <para>Retrieves the PCI devices with name "beef" on host1.
   ///   </para>
   /// </example>
   /// <example>
   ///   <code>PS C:\> Get-VMHostPciDevice -Name beef -DeviceClass mass_storage_controller -VMHost host1</code>
   ///   <para>Retrieves the PCI devices with name "beef" and device class "mass_storage_controller" on host1.
   ///   </para>
   /// </example>
   /// <example>
   ///   <code>PS C:\> Get-VMHostPciDevice -Name *hy* -DeviceClass mass_storage_controller -VMHost host1</code>
   ///   <para>Retrieves the PCI devices with name containing "hy" and device class "mass_storage_controller" on host1.
   ///   </para>
   /// </example>
   /// <example>
   ///   <code>PS C:\> Get-VMHostPciDevice -DeviceClass mass_storage_controller -VMHost host1</code>
   ///   <para>Retrieves the PCI devices with device class "mass_storage_controller" on host1.
   ///   </para>
   /// </example>
   /// <example>
   ///   <code>PS C:\> Get-VMHostPciDevice -VMHost host1, host2</code>
   ///   <para>Retrieves the PCI devices on host1 and host2.
   ///   </para>
   /// </example>
   /// <example>
   ///   <code>PS C:\> Get-VMHost host1, host2 | Get-VMHostPciDevice</code>
   ///   <para>Retrieves the PCI devices on host1 and host2.
   ///   </para>
   /// </example>
   /// <example>
   ///   <code>PS C:\> Get-Cluster PROD | Get-VMHost | Get-VMHostPciDevice</code>
   ///   <para>Retrieves the PCI devices on the all members of the PROD cluster.
   ///   </para>
   /// </example>
   [Cmdlet(VerbsCommon.Get, "VMHostPciDevice", DefaultParameterSetName = DEFAULT_PARAMETER_SET)]
   [OutputType(typeof(VMHostPciDevice))]
   public class GetVMHostPciDevice : EvteTo.VimAutomation.ViCore.Util10Ps.BaseCmdlet.BaseCmdlet
   {
      /// <summary>
      /// There is only one parameter set, so Name, VMHost and DeviceClass may be combined freely.
      /// </summary>
      private const string DEFAULT_PARAMETER_SET = "Default";
      private VIServer[] _server;

      /// <summary>
      /// <para type="description">PCI device name</para>
      /// </summary>
      [Parameter(
          ParameterSetName = DEFAULT_PARAMETER_SET,
          Mandatory = false,
          ValueFromPipeline = false,
          ValueFromPipelineByPropertyName = false)]
      public string[] Name { get; set; }

      /// <summary>
      /// <para type="description">VMHost for which to look up the PCI devices </para>
      /// </summary>
      [ViParameter(Critical = true)]
      [Parameter(
          ParameterSetName = DEFAULT_PARAMETER_SET,
          Mandatory = false,
          ValueFromPipeline = true,
          ValueFromPipelineByPropertyName = false)]
      [ObnArgumentTransformation(
          typeof(VMHost),
          Critical = true)]
      public VMHost[] VMHost { get; set; }

      /// <summary>
      /// <para type="description">PCI device class</para>
      /// </summary>
      [Parameter(ParameterSetName = DEFAULT_PARAMETER_SET)]
      public PciDeviceClass[] DeviceClass { get; set; }

      [ObnArgumentTransformation(typeof(VIServer), Critical = true)]
      [Parameter]
      public VIServer[] Server
      {
         [DebuggerStepThrough]
         get { return _server; }
         [DebuggerStepThrough]
         set { _server = value; }
      }

      /// <summary>
      /// Null means no object type is named as affected, since the cmdlet only reads data.
      /// </summary>
      protected override Type[] AffectedObjectTypes
      {
         get { return null; }
      }

      protected override void GetMoListFromCmdletParameter(out IList<EvteTo.VimAutomation.Sdk.Interop.V1.VIObjectCoreInterop> moList, out string parameterName, out bool isServerParameterObnOnly)
      {
         // VMHost objects drive the server choice; Server is only used to resolve host names.
         moList = EvteTo.VimAutomation.Sdk.Util10.MoHelper.ConvertToVersion<EvteTo.VimAutomation.Sdk.Interop.V1.VIObjectCoreInterop>(VMHost);
         parameterName = "VMHost";
         // True means Server applies only when VMHost is given by name.
         isServerParameterObnOnly = true;
      }

      protected override List<TaskInterop> DoWork(VIAutomation client, List<VIObjectCoreInterop> moList)
      {
         // The host list, Name and DeviceClass are handed to the service unchanged, so filtering,
         // including wildcards such as *hy*, happens there. The true flag writes each device as
         // its own pipeline object rather than one collection.
         WriteObject(client.SystemManagementService.GetVMHostPciDevice(CommonUtil.DowncastList<VIObjectCoreInterop, VMHostInterop>(moList), Name, DeviceClass), true);

         // Output is already written, so no tasks are returned.
         return null;
      }

      protected override void EndProcessingErrorHandled()
      {
         // Any Name value that matched no device is reported as not found. This reads the Name
         // property of the base object type, which PCI devices share.
         _outputHelper.ReportErrorIfNotFound(Name, typeof(EvteTo.VimAutomation.Sdk.Types.V1.VIObject).GetProperty("Name"));

         base.EndProcessingErrorHandled();
      }
   }
}
