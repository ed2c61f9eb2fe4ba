using System.Collections.Generic;
using System.Management.Automation;
using EvteTo.VimAutomation.ViCore.Interop.V1;
using EvteTo.VimAutomation.ViCore.Interop.V1.Inventory;
using EvteTo.VimAutomation.ViCore.Interop.V1.Task;
using EvteTo.VimAutomation.ViCore.Interop.V1.Host.Networking;
using EvteTo.VimAutomation.Sdk.Util10;
using EvteTo.VimAutomation.Sdk.Util10Ps;
using EvteTo.VimAutomation.Sdk.Util10Ps.BaseCmdlet;
using EvteTo.VimAutomation.Sdk.Types.V1;
using VimException = EvteTo.VimAutomation.Sdk.Types.V1.ErrorHandling.VimException;
using EvteTo.VimAutomation.Sdk.Util10.ErrorHandling;
using EvteTo.VimAutomation.ViCore.Types.V1.Host.Networking;
using EvteTo.VimAutomation.ViCore.Types.V1.Inventory;
using EvteTo.VimAutomation.ViCore.Types.V1.VirtualDevice;
using EvteTo.VimAutomation.ViCore.Util10;
using EvteTo.VimAutomation.ViCore.Util10Ps;
using VVirtualNetworkAdapterType = EvteTo.VimAutomation.ViCore.Types.V1.VirtualDevice.VirtualNetworkAdapterType;
using CommonUtil = EvteTo.VimAutomation.Sdk.Util10.CommonUtil;
using ExceptionHelper = EvteTo.VimAutomation.Sdk.Util10.ErrorHandling.ExceptionHelper;
using SharedParameterHelper = EvteTo.VimAutomation.ViCore.Util10.SharedParameterHelper;

namespace EvteTo.VimAutomation.ViCore.Cmdlets.Commands.VirtualDevice
{
   /// <summary>
   /// <para type="synopsis">Creates a new network adapter for a VM.</para>
   /// 
   /// <para type="description">The New-NetworkAdapter cmdlet creates a new network adapter for a VM.</para>
   /// 
   /// <example>
   /// <para>-------------------------- EXAMPLE 1 --------------------------</para>
   /// <para>PS C:\>New-NetworkAdapter -VM "myVM" -NetworkName "Network adapter 1"</para>
   /// <para>Creates a new network adapter and adds it to the VM 'myVM'. The adapter is connected to the network 'Network adapter 1'.</para>
   /// </example>
   /// 
   /// <para type="link">Get-NetworkAdapter</para>
   /// <para type="link">Remove-NetworkAdapter</para>
   /// <para type="link">Set-NetworkAdapter</para>
   /// 
   /// </summary>
   [Cmdlet(VerbsCommon.New,
           "NetworkAdapter",
           DefaultParameterSetName = DefaultParamSet,
           ConfirmImpact = ConfirmImpact.Medium,
           SupportsShouldProcess = true)]
   [OutputType(typeof(ViCore.Types.V1.VirtualDevice.NetworkAdapter))]
   public class NewNetworkAdapter : VirtualDeviceCreator
   {
      #region constants

      /// <summary>
      /// Parameter set names are matched by DoWork's switch; renaming one here without updating the
      /// switch sends that set to the default branch, which returns no tasks.
      /// </summary>
      private const string ConnectToPortgroupParamSet = "ConnectToPortgroup";
      private const string DefaultParamSet = "Default";
      private const string AdvancedParamset = "Advanced";

      #endregion


      #region constructors

      #endregion


      #region backing fields

      /// <summary>
      /// Backing fields hold the bound parameter values; the worker methods read these fields
      /// directly rather than the properties.
      /// </summary>
      string _macAddress;
      string _networkName;
      bool _startConnected;
      bool _wakeOnLan;
      VVirtualNetworkAdapterType _type;
      string _portKey;
      DistributedSwitch _distributedSwitch;

      #endregion


      #region public properties

      /// <summary>
      /// <para type="description">The static MAC address of the new adapter. MAC address must 
      /// be related to EvteTo's vendor OUI.
      /// When this parameter is not specified, automatic MAC assignment will be applied.</para>
      /// </summary>
      [Parameter]
      [ValidateNotNull]
      public string MacAddress
      {
         get { return _macAddress; }
         set
         {
            // A null MAC skips validation so that automatic MAC assignment applies; any other
            // value must pass the static MAC check before it is stored.
            if (value != null)
            {
               SharedParameterHelper.TryValidateStaticMacAddress(value);
            }
            _macAddress = value;
         }
      }

      /// <summary>
      /// <para type="description">Specifies the name of the network port group associated with 
      /// the new network adapter.</para>
      /// </summary>
      [Parameter(
         ParameterSetName = DefaultParamSet,
         Mandatory = true
      )]
      [ValidateNotNull]
      public string NetworkName
      {
         get { return _networkName; }
         set { _networkName = value; }
      }

      /// <summary>
      /// <para type="description">Determines whether or not the virtual adapter is connected when
      /// the VM to which the adapter belongs is powered on. If this parameter
      /// is not specified, the virtual adapter will not be connected when the VM is powered on.</para>
      /// </summary>
      [Parameter]
      public SwitchParameter StartConnected
      {
         get { return _startConnected; }
         set { _startConnected = value; }
      }

      /// <summary>
      /// <para type="description">Determines whether the virtual network card supports Wake-on-LAN. If this parameter is
      /// not specified, the new network card does not support Wake-on-LAN.</para>
      /// </summary>
      [Parameter]
      public SwitchParameter WakeOnLan
      {
         get { return _wakeOnLan; }
         set { _wakeOnLan = value; }
      }

      /// <summary>
      /// <para type="description">Specifies the network adapter type. If this parameter is not
      /// specified, the cmdlet creates a non-specific network adapter for guest
      /// operating systems that don't support a specific network adapter type.</para>
      /// </summary>
      [Parameter]
      public VVirtualNetworkAdapterType Type
      {
         get { return _type; }
         set { _type = value; }
      }

      /// <summary>
      /// <para type="description">Specifies the port key of the distributed switch.</para>
      /// </summary>
      [Parameter(
         ParameterSetName = AdvancedParamset, 
         Mandatory = true)]
      [ValidateNotNull]
      [Alias("PortKey")]
      public string PortId
      {
         get { return _portKey; }
         set { _portKey = value; }
      }

      /// <summary>
      /// <para type="description">Specifies the  distributed switch.</para>
      /// </summary>
      [Parameter(
         ParameterSetName = AdvancedParamset)]
      [ValidateNotNull]
      [ViParameter(Mandatory = true)]
      [ObnArgumentTransformation(typeof(DistributedSwitch))]
      public DistributedSwitch DistributedSwitch
      {
         get { return _distributedSwitch; }
         set { _distributedSwitch = value; }
      }


      /// <summary>
      /// <para type="description">Specifies the standard portgroup the host adapter connects to. 
      /// This value must be one of the VirtualPortGroup objects returned by 
      /// Get-VirtualPortGroup.</para>
      /// </summary>
      [Parameter(
          ParameterSetName = ConnectToPortgroupParamSet,
          Mandatory = true)]
      [ValidateNotNull]
      [ViParameter(Mandatory = true, ParameterSetName = ConnectToPortgroupParamSet)]
      [ObnArgumentTransformation(typeof(VirtualPortGroupBase))]
      public VirtualPortGroupBase Portgroup { get; set; }

      #endregion

      #region VirtualDeviceCreator override methods

      /// <summary>
      /// Overridden to able to display informative messages to the user when
      /// creating the virtual device.
      /// </summary>
      protected override string CmdletName
      {
         get { return "New-NetworkAdapter"; }
      }

      #endregion

      #region BaseCmdlet backend worker
      /// <summary>
      /// Contains the actual functionality of the cmdlet.
      /// </summary>
      protected override List<TaskInterop> DoWork(VIAutomation client, List<VIObjectCoreInterop> moList)
      {
         List<TaskInterop> taskList;
         // A null list becomes the default, so no VMs means no confirmation loop work and an empty
         // task list.
         var vmList = CommonUtil.DowncastList<VIObjectCoreInterop, VirtualMachineInterop>(CommonUtil.NullToDefault(moList));
         switch (base.ParameterSetName)
         {
            // Default and Advanced share one path; the service call receives both the network name
            // and the switch plus port key, and whichever set was bound leaves the others null.
            case DefaultParamSet:
            case AdvancedParamset:
               taskList = NewNetworkAdapterDefault(vmList, client);
               break;
            case ConnectToPortgroupParamSet:
               taskList = NewNetworkAdapterToPortgroup(vmList, client);
               break;
            default:
               // An unknown parameter set yields a null task list rather than an empty one.
               taskList = null;
               break;
         }
         return taskList;
      }

      private List<TaskInterop> NewNetworkAdapterDefault(List<VirtualMachineInterop> vmList,
         VIAutomation client)
      {
         // The task list
         var taskList = new List<TaskInterop>();

         // Names are gathered for all VMs up front so that the single confirmation prompt lists
         // every target.
         var vmNameList = CommonUtil.UpcastList<VirtualMachineInterop, NamedObject>(vmList);

         // Should process, only once
         string confirmMessage;
         confirmMessage = string.Format(ResourceHelper.ResourceService.GetString("Core_NewNetworkAdapter_DoWork_ActionMessage"),
            FormattingHelper.NamesToString(vmNameList), _macAddress, _networkName, _startConnected, _wakeOnLan);
         // Confirmation is asked once for the whole batch; declining returns an empty list and no
         // VM is touched.
         if (!ShouldProcess(confirmMessage, confirmMessage, confirmMessage)) return taskList;

         foreach (var vm in vmList)
         {
            try
            {
               // The switch conversion sits inside the try, so a failure here is reported per VM
               // like a service failure.
               DistributedSwitchInterop distributedSwitchConvInterop = MoHelper.ConvertToVersion<DistributedSwitchInterop>(_distributedSwitch);
               taskList.Add(client.VirtualDeviceService.NewVirtualNetworkAdapter(vm,
                                          _macAddress,
                                          distributedSwitchConvInterop,
                                          _networkName,
                                          _portKey,
                                          _startConnected,
                                          _wakeOnLan,
                                          _type,
                                          ShouldRunAsync));
            }
            catch (VimException.VimException vimExc)
            {
               var targetObject = vimExc.TargetObject;
               // An error whose target is the requested network name is raised as terminating,
               // since the same missing network would fail for every remaining VM; other errors
               // are reported and the loop continues.
               if (targetObject != null && targetObject.ToString() == _networkName)
               {
                  throw ExceptionHelper.MakeDistributedTerminatingError(vimExc);
               }

               _messageHelper.WriteNonTerminatingError(vimExc);
            }
            catch (System.Exception exc)
            {
               // Any other exception is written as non-terminating with the connection id, so one
               // VM's failure does not stop the rest.
               MessageHelper.WriteNonTerminatingError(exc, client.ConnectionId);
            }
         }

         return taskList;
      }

      private List<TaskInterop> NewNetworkAdapterToPortgroup(List<VirtualMachineInterop> vmList, VIAutomation client)
      {
         // The task list
         var taskList = new List<TaskInterop>();

         // Assert same client
         var portgroupInterop = MoHelper.ConvertToVersion<VirtualPortGroupBaseInterop>(Portgroup);
         // The port group must come from the same connection as the client; this check runs before
         // any prompt, so a mismatch stops the cmdlet before anything is created.
         SharedParameterHelper.AssertSameClient(portgroupInterop, portgroupInterop.Name, client);

         // The message is built once, but confirmation is asked per VM below, unlike the default
         // path's single prompt.
         var confirmMessage = string.Format(ResourceHelper.ResourceService.GetString("Core_NewNetworkAdapter_DoWork_ActionMessage_ConnectToPortgroup"),
                                               _macAddress, portgroupInterop.Name, _startConnected, _wakeOnLan);
         foreach (VirtualMachineInterop vm in vmList)
         {
            // Should process
            if (!ShouldProcess(vm.Name, confirmMessage)) continue;

            try
            {
               taskList.Add(client.VirtualDeviceService.NewVirtualNetworkAdapter(vm,
                                          _macAddress,
                                          portgroupInterop,
                                          _startConnected,
                                          _wakeOnLan,
                                          _type,
                                          ShouldRunAsync));
            }
            catch (VimException.VimException vimExc)
            {
               // Errors here go through the shared error service rather than the message helper;
               // other exception types are not caught and leave the loop.
               Sdk.Interop.V1.CoreServiceFactory.CoreService.ErrorService.ProcessError(vimExc);
            }
         }

         return taskList;
      }
      #endregion
   }
}
