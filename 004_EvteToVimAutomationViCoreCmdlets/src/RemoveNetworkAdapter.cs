using System;
using System.Collections;
using System.Collections.Generic;
using System.Management.Automation;
using EvteTo.VimAutomation.ViCore.Interop.V1;
using EvteTo.VimAutomation.ViCore.Interop.V1.Task;
using EvteTo.VimAutomation.Sdk.Util10;
using EvteTo.VimAutomation.Sdk.Util10Ps;
using EvteTo.VimAutomation.ViCore.Util10;
using EvteTo.VimAutomation.ViCore.Util10Ps;
using EvteTo.VimAutomation.ViCore.Types.V1.VirtualDevice;
using NetworkAdapterInterop = EvteTo.VimAutomation.ViCore.Interop.V1.VirtualDevice.NetworkAdapterInterop;
using VirtualMachineInterop = EvteTo.VimAutomation.ViCore.Interop.V1.Inventory.VirtualMachineInterop;
using VIVirtualMachine = EvteTo.VimAutomation.ViCore.Types.V1.Inventory.VirtualMachine;
using EvteTo.VimAutomation.Sdk.Types.V1;
using CommonUtil = EvteTo.VimAutomation.Sdk.Util10.CommonUtil;

namespace EvteTo.VimAutomation.ViCore.Cmdlets.Commands
{
   /// <summary>
   /// <para type="synopsis">Removes selected network adapters from a VM.</para>
   /// 
   /// <para type="description">The Remove-NetworkAdapter cmdlet removes the selected network adapters from a VM.</para>
   /// 
   /// <example>
   /// <para>------------------- Example 1 -------------------</para>
   /// <para>C:\PS>Get-NetworkAdapter -VM "VM1" -Name "networkAdapter1" | Remove-NetworkAdapter</para>
   /// <para>Removes the network adapter "networkAdapter1" from the virtual machine "VM1".</para>
   /// </example>
   /// 
   /// <para type="link">Get-NetworkAdapter</para>
   /// <para type="link">New-NetworkAdapter</para>
   /// <para type="link">Set-NetworkAdapter</para>
   /// 
   /// </summary>
   [Cmdlet(VerbsCommon.Remove,
           "NetworkAdapter",
           ConfirmImpact = ConfirmImpact.High,
           SupportsShouldProcess = true)]
   [OutputType(typeof(void))]
   public class RemoveNetworkAdapter : ViCore.Util10Ps.BaseCmdlet.BaseCmdlet
   {
      #region backing fields

      EvteTo.VimAutomation.ViCore.Types.V1.VirtualDevice.NetworkAdapter[] _nics;

      #endregion

      #region public properties

      /// <summary>
      /// <para type="description">Specifies the network adapter you want to remove. This parameter takes an NetworkAdapter object as input.</para>
      /// </summary>
      [Parameter(Mandatory = true, Position = 0, ValueFromPipeline = true)]
      [ValidateNotNullOrEmpty]
      public ViCore.Types.V1.VirtualDevice.NetworkAdapter[] NetworkAdapter
      {
         get { return _nics; }
         set { _nics = value; }
      }

      #endregion

      #region BaseCmdlet override methods

      /// <summary>
      /// Indicates which parameter to use when processing the pipeline
      /// </summary>
      protected override void GetMoListFromCmdletParameter(out IList<Sdk.Interop.V1.VIObjectCoreInterop> moList,
                                                          out string parameterName,
                                                          out bool isServerParameterObnOnly)
      {
         // The bound adapters become the objects processed, and the parameter name lets errors
         // point at NetworkAdapter.
         moList = MoHelper.ConvertToVersion<Sdk.Interop.V1.VIObjectCoreInterop>(NetworkAdapter);
         parameterName = nameof(NetworkAdapter);
         isServerParameterObnOnly = false;
      }

      /// <summary>
      /// Gets the types of the objects for which the cmdlet is applicable.
      /// </summary>
      protected override Type[] AffectedObjectTypes
      {
         // Removing an adapter changes its VM, so the VM type is reported as the affected object
         // type.
         get { return new[] { typeof(VIVirtualMachine) }; }
      }
      #endregion

      #region ctor
      /// <summary>
      /// Ctor
      /// </summary>
      public RemoveNetworkAdapter()
      {
         // The localized operation name is loaded once and shown as the confirmation action.
         _opName = ResourceHelper.ResourceService.GetString("Core_RemoveNetworkAdapter_Ctor_OperationName");
      }
      #endregion


      #region BaseCmdlet backend work
      /// <summary>
      /// Contains the actual functionality of the cmdlet.
      /// </summary>
      protected override List<TaskInterop> DoWork(VIAutomation client, List<VIObjectCoreInterop> moList)
      {
         // The task list
         var taskList = new List<TaskInterop>();

         // A null list becomes the default, so no adapters means nothing is removed and an empty
         // list is returned.
         var networkAdapters = CommonUtil.DowncastList<VIObjectCoreInterop, NetworkAdapterInterop>(CommonUtil.NullToDefault(moList));
         var nicList = CommonUtil.UpcastList<NetworkAdapterInterop, NamedObject>(networkAdapters);

         // Execute the call
         if (ShouldProcess(FormattingHelper.NamesToString(nicList), _opName))
         {
            // All adapters are removed in one service call after a single confirmation; nothing
            // here catches a failure from that call.
            taskList.AddRange(client.VirtualDeviceService.RemoveVirtualDevice(networkAdapters.ToArray(), ShouldRunAsync));
         }
         return taskList;
      }
      #endregion
   }
}
