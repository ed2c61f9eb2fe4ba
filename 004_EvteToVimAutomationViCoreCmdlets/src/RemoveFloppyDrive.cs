using System;
using System.Collections;
using System.Collections.Generic;
using System.Management.Automation;
using EvteTo.VimAutomation.ViCore.Interop.V1;
using EvteTo.VimAutomation.ViCore.Interop.V1.Task;
using EvteTo.VimAutomation.Sdk.Util10;
using EvteTo.VimAutomation.Sdk.Util10Ps;
using EvteTo.VimAutomation.ViCore.Util10Ps;
using EvteTo.VimAutomation.ViCore.Types.V1.VirtualDevice;
using FloppyDriveInterop = EvteTo.VimAutomation.ViCore.Interop.V1.VirtualDevice.FloppyDriveInterop;
using VirtualMachineInterop = EvteTo.VimAutomation.ViCore.Interop.V1.Inventory.VirtualMachineInterop;
using VIVirtualMachine = EvteTo.VimAutomation.ViCore.Types.V1.Inventory.VirtualMachine;
using EvteTo.VimAutomation.Sdk.Types.V1;
using CommonUtil = EvteTo.VimAutomation.Sdk.Util10.CommonUtil;
using EvteTo.VimAutomation.ViCore.Util10;

namespace EvteTo.VimAutomation.ViCore.Cmdlets.Commands
{
   /// <summary>
   /// <para type="synopsis">Removes virtual floppy drives from a VM.</para>
   /// 
   /// <para type="description">The Remove-FloppyDrive cmdlet removes the specified virtual floppy drive from the VM.</para>
   /// 
   /// <example>
   /// <para>------------------- Example 1 -------------------</para>
   /// <para>C:\PS>Get-FloppyDrive -VM "VM1" | Remove-FloppyDrive</para>
   /// <para>Removes the floppy drive from VM1.</para>
   /// </example>
   /// 
   /// <para type="link">Get-FloppyDrive</para>
   /// <para type="link">New-FloppyDrive</para>
   /// <para type="link">Set-FloppyDrive</para>
   /// 
   /// </summary>
   [Cmdlet(VerbsCommon.Remove,
           "FloppyDrive",
           ConfirmImpact = ConfirmImpact.High,
           SupportsShouldProcess = true)]
   [OutputType(typeof(void))]
   public class RemoveFloppyDrive : ViCore.Util10Ps.BaseCmdlet.BaseCmdlet
   {
      #region backing field

      EvteTo.VimAutomation.ViCore.Types.V1.VirtualDevice.FloppyDrive[] _floppies;

      #endregion

      #region public properties

      /// <summary>
      /// <para type="description">Specifies the floppy drive you want to remove. This parameter accepts a FloppyDrive object as input.</para>
      /// </summary>
      [Parameter(Mandatory = true, Position = 0, ValueFromPipeline = true)]
      [ValidateNotNullOrEmpty]
      public ViCore.Types.V1.VirtualDevice.FloppyDrive[] Floppy
      {
         get { return _floppies; }
         set { _floppies = value; }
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
         // The bound floppies become the objects processed, and the parameter name lets errors
         // point at Floppy.
         moList = MoHelper.ConvertToVersion<Sdk.Interop.V1.VIObjectCoreInterop>(Floppy);
         parameterName = nameof(Floppy);
         isServerParameterObnOnly = false;
      }

      /// <summary>
      /// Gets the types of the objects for which the cmdlet is applicable.
      /// </summary>
      protected override Type[] AffectedObjectTypes
      {
         // The owning VM is the affected type because removing a floppy drive changes the VM's
         // configuration.
         get { return new[] { typeof(VIVirtualMachine) }; }
      }
      #endregion

      #region ctor
      /// <summary>
      /// Ctor
      /// </summary>
      public RemoveFloppyDrive()
      {
         // The localized operation name is loaded once and shown as the action in the confirmation
         // prompt.
         _opName = ResourceHelper.ResourceService.GetString("Core_RemoveFloppyDrive_Ctor_OperationName");
      }
      #endregion

      #region BaseCmdlet backend work
      /// <summary>
      /// Contains the actual functionality of the cmdlet.
      /// </summary>
      protected override List<TaskInterop> DoWork(VIAutomation client, List<VIObjectCoreInterop> moList)
      {
         // A null object list becomes the default, so no input gives an empty result without
         // calling the service.
         var floppies = CommonUtil.DowncastList<VIObjectCoreInterop, FloppyDriveInterop>(CommonUtil.NullToDefault(moList));
         var namedFloppies = CommonUtil.UpcastList<FloppyDriveInterop, NamedObject>(floppies);
         var results = new List<TaskInterop>();
         
         // A single confirmation covers all floppies; answering no leaves every drive in place.
         if (ShouldProcess(FormattingHelper.NamesToString(namedFloppies), _opName))
         {
            // All floppies are removed in one service call rather than one at a time.
            results.AddRange(client.VirtualDeviceService.RemoveVirtualDevice(floppies.ToArray(), ShouldRunAsync));
         }

         return results;
      }
      #endregion
   }
}
