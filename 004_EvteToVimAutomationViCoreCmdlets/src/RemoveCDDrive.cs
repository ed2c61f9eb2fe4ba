using System;
using System.Collections;
using System.Collections.Generic;
using System.Management.Automation;
using EvteTo.VimAutomation.ViCore.Interop.V1.Task;
using EvteTo.VimAutomation.Sdk.Util10;
using EvteTo.VimAutomation.Sdk.Util10Ps;
using EvteTo.VimAutomation.ViCore.Interop.V1;
using EvteTo.VimAutomation.ViCore.Types.V1.Host.Networking;
using EvteTo.VimAutomation.ViCore.Types.V1.VirtualDevice;
using CDDriveInterop = EvteTo.VimAutomation.ViCore.Interop.V1.VirtualDevice.CDDriveInterop;
using VirtualMachineInterop = EvteTo.VimAutomation.ViCore.Interop.V1.Inventory.VirtualMachineInterop;
using VIVirtualMachine = EvteTo.VimAutomation.ViCore.Types.V1.Inventory.VirtualMachine;
using EvteTo.VimAutomation.Sdk.Types.V1;
using CommonUtil = EvteTo.VimAutomation.Sdk.Util10.CommonUtil;
using EvteTo.VimAutomation.ViCore.Util10;

namespace EvteTo.VimAutomation.ViCore.Cmdlets.Commands
{
   /// <summary>
   /// <para type="synopsis">Removes virtual CD/DVD drives from a VM.</para>
   /// 
   /// <para type="description">The Remove-CDDrive cmdlet removes the specified virtual CD/DVD drive from the VM.</para>
   /// 
   /// <example>
   /// <para>------------------- Example 1 -------------------</para>
   /// <para>C:\PS>Get-CDDrive -VM "VM1" | Remove-CDDrive</para>
   /// <para>Removes the CD drive from VM1.</para>
   /// </example>
   /// 
   /// <para type="link">Get-CDDrive</para>
   /// <para type="link">New-CDDrive</para>
   /// <para type="link">Set-CDDrive</para>
   /// 
   /// </summary>
   [Cmdlet(VerbsCommon.Remove,
           "CDDrive",
           ConfirmImpact = ConfirmImpact.High,
           SupportsShouldProcess = true)]
   [OutputType(typeof(void))]
   public class RemoveCDDrive : ViCore.Util10Ps.BaseCmdlet.BaseCmdlet
   {
      #region backing fields

      EvteTo.VimAutomation.ViCore.Types.V1.VirtualDevice.CDDrive[] _cds;

      #endregion

      #region public properties

      /// <summary>
      /// <para type="description">Specifies the virtual CD/DVD drive from which you want to remove. This parameter accepts a CDDrive objects as input.</para>
      /// </summary>
      [Parameter(Mandatory = true, Position = 0, ValueFromPipeline = true)]
      [ValidateNotNullOrEmpty]
      public ViCore.Types.V1.VirtualDevice.CDDrive[] CD
      {
         get { return _cds; }
         set { _cds = value; }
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
         // The bound drives are handed to the base class as the objects to process, and the
         // parameter name lets errors point at CD.
         moList = MoHelper.ConvertToVersion<Sdk.Interop.V1.VIObjectCoreInterop>(CD);
         parameterName = nameof(CD);
         isServerParameterObnOnly = false;
      }

      /// <summary>
      /// Gets the types of the objects for which the cmdlet is applicable.
      /// </summary>
      protected override Type[] AffectedObjectTypes
      {
         // Removal changes the owning VM, so the VM type is what the cmdlet reports as affected
         // rather than the drive type.
         get { return new[] { typeof(VIVirtualMachine) }; }
      }
      #endregion

      #region ctor
      /// <summary>
      /// Ctor
      /// </summary>
      public RemoveCDDrive()
      {
         // The operation name is read once per instance and is used as the action text in the
         // confirmation prompt.
         _opName = ResourceHelper.ResourceService.GetString("Core_RemoveCDDrive_Ctor_OperationName");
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
         // A null list is replaced by the default, so removing nothing produces an empty task
         // list.
         var cds = CommonUtil.DowncastList<VIObjectCoreInterop, CDDriveInterop>(CommonUtil.NullToDefault(moList));
         var namedCDDrives = CommonUtil.UpcastList<CDDriveInterop, NamedObject>(cds);

         // One prompt covers every drive; declining removes none of them.
         if (ShouldProcess(FormattingHelper.NamesToString(namedCDDrives), _opName))
         {
            // Execute the call
            taskList.AddRange(client.VirtualDeviceService.RemoveVirtualDevice(cds.ToArray(), ShouldRunAsync));
         }

         return taskList;
      }
      #endregion
   }
}
