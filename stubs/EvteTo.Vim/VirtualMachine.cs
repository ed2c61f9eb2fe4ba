// Stands in for the platform's web-services client library: the virtual machine view and what a host does on its calls.
using System;
using System.Linq;

namespace EvteTo.Vim
{
   public partial class VirtualMachine : ManagedEntity
   {
      private const string ToolsRunning = "guestToolsRunning";

      public VirtualMachine(VimClient client, ManagedObjectReference moRef) : base(client, moRef)
      {
      }

      public VirtualMachineConfigInfo Config { get; set; }

      public GuestInfo Guest { get; set; }

      public VirtualMachineRuntimeInfo Runtime { get; set; }

      public ManagedEntityStatus GuestHeartbeatStatus { get; set; }

      public VirtualMachineSnapshotInfo Snapshot { get; set; }

      public ManagedObjectReference[] Datastore { get; set; }

      // The VM powers on on the host it is registered on; the host argument (where to power on) is not used.
      public ManagedObjectReference PowerOnVM_Task(ManagedObjectReference host) =>
         RunTask<VirtualMachine>(nameof(PowerOnVM_Task), vm => vm.SetPower(VirtualMachinePowerState.poweredOn, VirtualMachinePowerState.poweredOff, VirtualMachinePowerState.suspended));

      public void PowerOnVM(ManagedObjectReference host) => Client.WaitForTask(PowerOnVM_Task(host));

      public ManagedObjectReference PowerOffVM_Task() =>
         RunTask<VirtualMachine>(nameof(PowerOffVM_Task), vm => vm.SetPower(VirtualMachinePowerState.poweredOff, VirtualMachinePowerState.poweredOn, VirtualMachinePowerState.suspended));

      public void PowerOffVM() => Client.WaitForTask(PowerOffVM_Task());

      public ManagedObjectReference ResetVM_Task() =>
         RunTask<VirtualMachine>(nameof(ResetVM_Task), vm => vm.SetPower(VirtualMachinePowerState.poweredOn, VirtualMachinePowerState.poweredOn));

      // The guest calls ask the guest's tools, so they need a powered-on machine with its tools running.
      public void ShutdownGuest() => Invoke<VirtualMachine>(vm => vm.InGuest().SetPower(VirtualMachinePowerState.poweredOff, VirtualMachinePowerState.poweredOn));

      /// <summary>
      /// The power state changes before the call returns, unlike the platform, where ShutdownGuest,
      /// RebootGuest and StandbyGuest return at once and the guest changes state later on its own.
      /// </summary>
      public void RebootGuest() => Invoke<VirtualMachine>(vm => vm.InGuest().SetPower(VirtualMachinePowerState.poweredOn, VirtualMachinePowerState.poweredOn));

      public void StandbyGuest() => Invoke<VirtualMachine>(vm => vm.InGuest().SetPower(VirtualMachinePowerState.suspended, VirtualMachinePowerState.poweredOn));

      public void MountToolsInstaller() => Invoke<VirtualMachine>(vm => vm.SetInstaller(true));

      public void UnmountToolsInstaller() => Invoke<VirtualMachine>(vm => vm.SetInstaller(false));

      // A new snapshot becomes a child of the current one and the current one itself; quiescing needs the tools.
      public ManagedObjectReference CreateSnapshot_Task(string name, string description, bool memory, bool quiesce) =>
         RunTask<VirtualMachine>(nameof(CreateSnapshot_Task), vm =>
         {
            if (quiesce)
            {
               vm.InGuest();
            }
            // The description and memory arguments are not used here, unlike the platform, which
            // keeps the description in the snapshot tree and saves the machine's memory state when
            // memory is true.
            var tree = new VirtualMachineSnapshotTree
            {
               Snapshot = new ManagedObjectReference("VirtualMachineSnapshot", $"{vm.MoRef.Value}-snapshot-{Client.Server.NewId()}"),
               Name = name,
               CreateTime = DateTime.UtcNow,
               ChildSnapshotList = new VirtualMachineSnapshotTree[0],
            };
            var parent = vm.Snapshot == null ? null : Find(vm.Snapshot.RootSnapshotList, vm.Snapshot.CurrentSnapshot);
            if (parent == null)
            {
               vm.Snapshot = new VirtualMachineSnapshotInfo { RootSnapshotList = (vm.Snapshot?.RootSnapshotList ?? new VirtualMachineSnapshotTree[0]).Concat(new[] { tree }).ToArray() };
            }
            else
            {
               parent.ChildSnapshotList = parent.ChildSnapshotList.Concat(new[] { tree }).ToArray();
            }
            vm.Snapshot.CurrentSnapshot = tree.Snapshot;
            Client.Server.AddSnapshot(vm, tree.Snapshot);
            return tree.Snapshot;
         });

      public ManagedObjectReference CreateSnapshot(string name, string description, bool memory, bool quiesce) =>
         (ManagedObjectReference)Client.WaitForTask(CreateSnapshot_Task(name, description, memory, quiesce));

      // The stand-in keeps no delta files of snapshots, so consolidating has nothing to do.
      public ManagedObjectReference RemoveAllSnapshots_Task(bool? consolidate) =>
         RunTask<VirtualMachine>(nameof(RemoveAllSnapshots_Task), vm => Client.Server.RemoveSnapshots(vm));

      public void RemoveAllSnapshots(bool? consolidate) => Client.WaitForTask(RemoveAllSnapshots_Task(consolidate));

      private static VirtualMachineSnapshotTree Find(VirtualMachineSnapshotTree[] trees, ManagedObjectReference snapshot)
      {
         foreach (var tree in trees ?? new VirtualMachineSnapshotTree[0])
         {
            var found = tree.Snapshot.Equals(snapshot) ? tree : Find(tree.ChildSnapshotList, snapshot);
            if (found != null)
            {
               return found;
            }
         }
         return null;
      }

      private VirtualMachine InGuest()
      {
         if (Runtime.PowerState != VirtualMachinePowerState.poweredOn)
         {
            throw InvalidPowerState();
         }
         if (Guest.ToolsRunningStatus != ToolsRunning)
         {
            throw new VimFaultException("ToolsUnavailable", $"Cannot complete operation because the guest tools are not running in virtual machine '{Name}'.");
         }
         return this;
      }

      // Moves to the new power state from one of the allowed ones; installed tools run while the machine is on.
      private object SetPower(VirtualMachinePowerState state, params VirtualMachinePowerState[] from)
      {
         if (!from.Contains(Runtime.PowerState))
         {
            throw InvalidPowerState();
         }
         bool toolsUp = state == VirtualMachinePowerState.poweredOn && Guest.ToolsVersionStatus2 != "guestToolsNotInstalled";
         Runtime.PowerState = state;
         Guest.ToolsRunningStatus = toolsUp ? ToolsRunning : "guestToolsNotRunning";
         GuestHeartbeatStatus = toolsUp ? ManagedEntityStatus.green : ManagedEntityStatus.gray;
         return null;
      }

      private void SetInstaller(bool mount)
      {
         if (Runtime.PowerState != VirtualMachinePowerState.poweredOn)
         {
            throw InvalidPowerState();
         }
         if (Runtime.ToolsInstallerMounted == mount)
         {
            throw new VimFaultException("InvalidState", mount ? "The tools installer is already mounted." : "The tools installer is not mounted.");
         }
         Runtime.ToolsInstallerMounted = mount;
      }

      private VimFaultException InvalidPowerState() =>
         new VimFaultException("InvalidPowerState", $"The attempted operation cannot be performed in the current state ({Runtime.PowerState}).");
   }
}
