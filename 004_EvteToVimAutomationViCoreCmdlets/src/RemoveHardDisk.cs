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
using HardDiskInterop = EvteTo.VimAutomation.ViCore.Interop.V1.VirtualDevice.HardDiskInterop;
using VirtualMachineInterop = EvteTo.VimAutomation.ViCore.Interop.V1.Inventory.VirtualMachineInterop;
using VIVirtualMachine = EvteTo.VimAutomation.ViCore.Types.V1.Inventory.VirtualMachine;
using VimException = EvteTo.VimAutomation.Sdk.Types.V1.ErrorHandling.VimException;
using EvteTo.VimAutomation.Sdk.Types.V1;
using CommonUtil = EvteTo.VimAutomation.Sdk.Util10.CommonUtil;
using EvteTo.VimAutomation.ViCore.Util10;

namespace EvteTo.VimAutomation.ViCore.Cmdlets.Commands
{
   /// <summary>
   /// <para type="synopsis">Removes hard disks from a VM and deletes the disk from disk storage.</para>
   /// <para type="description">The Remove-HardDisk cmdlet removes one or more hard disks from the specified VM and deletes the disk files from disk storage.</para>
   /// 
   /// <example>
   /// <para>-------------------------- EXAMPLE 1 --------------------------</para>
   /// <para>PS C:\>Get-HardDisk -VM "SampleVM" -Name "Hard disk 3" | Remove-HardDisk -Confirm:$false</para>
   /// <para>Deletes "Hard disk 3" from "SampleVM", including all data on the disk.</para>
   /// </example>
   /// 
   /// <para type="link">Get-HardDisk</para>
   /// <para type="link">New-Harddisk</para>
   /// <para type="link">Set-Harddisk</para>
   /// 
   /// </summary>
   [Cmdlet(VerbsCommon.Remove,
           "HardDisk",
           ConfirmImpact = ConfirmImpact.High,
           SupportsShouldProcess = true)]
   [OutputType(typeof(void))]
   public class RemoveHardDisk : ViCore.Util10Ps.BaseCmdlet.BaseCmdlet
   {
      #region backing fields

      ViCore.Types.V1.VirtualDevice.HardDisk[] _hardDiskList;
      /// <summary>
      /// The switch is passed through to the removal call; when it is off, the disk files stay on
      /// storage.
      /// </summary>
      SwitchParameter _deletePermanently; // delete hard disk with files

      #endregion

      #region public properties

      /// <summary>
      /// <para type="description">Specifies the one or more hard disk objects that you want to remove. You can assign an array of hard disk objects to this parameter. The hard disk objects can be retrieved using the Get-HardDisk cmdlet.</para>
      /// </summary>
      [Parameter(Mandatory = true, Position = 0, ValueFromPipeline = true)]
      [ValidateNotNullOrEmpty]
      public ViCore.Types.V1.VirtualDevice.HardDisk[] HardDisk
      {
         get { return _hardDiskList; }
         set { _hardDiskList = value; }
      }


      /// <summary>
      /// <para type="description">
      /// Optional switch to delete the hard disk, including deletion on disk storage. 
      /// If this parameter is not specified only the virtual disk is deleted 
      /// and the .vmdk file and flat file remain on disk.
      /// </para>
      /// </summary>
      [Parameter]
      public SwitchParameter DeletePermanently
      {
         get { return _deletePermanently; }
         set { _deletePermanently = value; }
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
         // The bound disks become the objects the base class processes, and the parameter name
         // lets errors point at HardDisk.
         moList = MoHelper.ConvertToVersion<Sdk.Interop.V1.VIObjectCoreInterop>(HardDisk);
         parameterName = nameof(HardDisk);
         isServerParameterObnOnly = false;
      }

      /// <summary>
      /// Gets the types of the objects for which the cmdlet is applicable.
      /// </summary>
      protected override Type[] AffectedObjectTypes
      {
         // The owning VM is listed as affected because removing a disk changes the VM's device
         // set.
         get { return new[] { typeof(VIVirtualMachine) }; }
      }
      #endregion

      #region ctor
      /// <summary>
      /// Ctor
      /// </summary>
      public RemoveHardDisk()
      {
         // The localized operation name is loaded once and used as the confirmation action text.
         _opName = ResourceHelper.ResourceService.GetString("Core_RemoveHardDisk_Ctor_OperationName");
      }
      #endregion

      #region BaseCmdlet backend work
      /// <summary>
      /// Contains the actual functionality of the cmdlet.
      /// </summary>
      protected override List<TaskInterop> DoWork(VIAutomation client, List<VIObjectCoreInterop> moList)
      {
         var results = new List<TaskInterop>();
         var hardDiskList = CommonUtil.DowncastList<VIObjectCoreInterop, HardDiskInterop>(CommonUtil.NullToDefault(moList));
         var namedHardDisks = CommonUtil.UpcastList<HardDiskInterop, NamedObject>(hardDiskList);

         // One prompt covers every disk; because ConfirmImpact is High, it appears by default
         // unless -Confirm:$false is given.
         if (ShouldProcess(FormattingHelper.NamesToString(namedHardDisks), _opName))
         {
            foreach (HardDiskInterop hardDisk in hardDiskList)
            {
               try
               {
                  // Disks are removed one call at a time so that a failure on one disk is reported
                  // while the rest are still processed.
                  results.AddRange(client.VirtualDeviceService.RemoveVirtualDevice(new[] {hardDisk}, _deletePermanently, ShouldRunAsync));
               }
               catch (VimException.VimException e)
               {
                  // Both catch branches write non-terminating errors; results holds tasks only for
                  // the disks that succeeded.
                  _messageHelper.WriteNonTerminatingError(e);
               }
               catch (System.Exception e)
               {
                  MessageHelper.WriteNonTerminatingError(e, client.ConnectionId);
               }
            }
         }

         return results;
      }
      #endregion
   }
}
