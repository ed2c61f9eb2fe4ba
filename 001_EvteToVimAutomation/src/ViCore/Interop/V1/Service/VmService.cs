using System;
using System.Collections.Generic;
using EvteTo.VimAutomation.ViCore.Interop.V1.ContentLibrary;
using EvteTo.VimAutomation.ViCore.Interop.V1.DatastoreManagement;
using EvteTo.VimAutomation.ViCore.Interop.V1.Host.VMStartPolicy;
using EvteTo.VimAutomation.ViCore.Interop.V1.Inventory;
using EvteTo.VimAutomation.ViCore.Interop.V1.OSCustomization;
using EvteTo.VimAutomation.ViCore.Interop.V1.Service.Parameters;
using EvteTo.VimAutomation.ViCore.Interop.V1.Task;
using EvteTo.VimAutomation.ViCore.Interop.V1.VM;
using EvteTo.VimAutomation.ViCore.Types.V1;
using EvteTo.VimAutomation.ViCore.Types.V1.Cluster;
using EvteTo.VimAutomation.ViCore.Types.V1.Host.VMStartPolicy;
using EvteTo.VimAutomation.ViCore.Types.V1.VirtualDevice;
using EvteTo.VimAutomation.ViCore.Types.V1.VM;

namespace EvteTo.VimAutomation.ViCore.Interop.V1.Service
{
   /// <summary>
   /// The virtual machines of one connection. A new VM goes into the container (a host, cluster or
   /// resource pool), on the host when one is given (which must belong to the container), in the folder
   /// (else the datacenter's VM folder), on the datastore (of a datastore cluster: its datastore with the
   /// most free space; else the host's). The methods return the task that creates the VM; unless it
   /// runs asynchronously, the task is done, and its failure is thrown as the module's error.
   /// </summary>
   public interface VmService
   {
      /// <summary>
      /// The questions the VMs wait on (every VM of the connection when null).
      /// </summary>
      IEnumerable<VMQuestionInterop> GetVMQuestion(IEnumerable<VirtualMachineInterop> vm);

      /// <summary>
      /// The customization specifications of the names (with wildcards; all when null).
      /// </summary>
      IEnumerable<OSCustomizationSpecInterop> GetOSCustomizationSpec(string[] name);

      /// <summary>
      /// The snapshots of the names (with wildcards) of every VM.
      /// </summary>
      IEnumerable<SnapshotInterop> GetSnapshot(string[] name);

      TaskInterop NewVM(NewVmParameters request);

      /// <summary>
      /// A VM deployed from the template, its guest customized by the specification.
      /// </summary>
      TaskInterop NewVM(TemplateInterop template, VMHostInterop host, string name, VIContainerInterop container, FolderInterop folder,
         StorageResourceInterop datastore, VirtualDiskStorageFormat? diskStorageFormat, OSCustomizationSpecInterop customization, bool allowNested,
         bool runAsync, string description, HARestartPriority? haRestartPriority, HAIsolationResponse? haIsolationResponse,
         DrsAutomationLevel? drsAutomationLevel, AdvancedOption[] advancedOption);

      /// <summary>
      /// A copy of the VM; a linked clone shares the disks of the reference snapshot.
      /// </summary>
      TaskInterop CloneVm(string name, string description, VMHostInterop host, VIContainerInterop container, FolderInterop folder,
         StorageResourceInterop datastore, VirtualDiskStorageFormat? diskStorageFormat, OSCustomizationSpecInterop customization, bool runAsync,
         VirtualMachineInterop vm, AdvancedOption[] advancedOption, bool linkedClone, Snapshot referenceSnapshot);

      /// <summary>
      /// The VM of a file on a datastore ("[datastore] folder/name.vmx"), under its own name when name is null.
      /// </summary>
      TaskInterop RegisterVM(string vmFilePath, string name, string description, FolderInterop folder, VIContainerInterop container,
         VMHostInterop host, HARestartPriority? haRestartPriority, HAIsolationResponse? haIsolationResponse,
         DrsAutomationLevel? drsAutomationLevel, bool runAsync);

      TaskInterop DeployContentLibraryTemplate(ContentLibraryItemInterop item, VMHostInterop host, string name, VIContainerInterop container,
         FolderInterop folder, StorageResourceInterop datastore, VirtualDiskStorageFormat? diskStorageFormat, bool runAsync,
         HARestartPriority? haRestartPriority, HAIsolationResponse? haIsolationResponse, DrsAutomationLevel? drsAutomationLevel, Type resultType);

      /// <summary>
      /// The start policies of the VMs and of the VMs on the hosts; of all VMs when neither is given.
      /// </summary>
      List<VMStartPolicyInterop> GetVmStartPolicy(IEnumerable<VirtualMachineInterop> vm, IEnumerable<VMHostInterop> vmHost);

      /// <summary>
      /// Changes the settings given (null: unchanged); an inherit flag makes the VM take the host's
      /// setting. Returns the policy as it is then.
      /// </summary>
      VMStartPolicyInterop SetVmStartPolicy(VMStartPolicyInterop startPolicy, VmStartAction? startAction, int? startOrder, bool unspecifiedStartOrder,
         int? startDelay, VmStopAction? stopAction, int? stopDelay, bool? waitForHeartBeat, bool inheritStopActionFromHost,
         bool inheritStopDelayFromHost, bool inheritWaitForHeartbeatFromHost, bool inheritStartDelayFromHost);
   }
}
