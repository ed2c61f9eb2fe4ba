using EvteTo.VimAutomation.ViCore.Interop.V1;
using EvteTo.VimAutomation.ViCore.Interop.V1.VM;

namespace EvteTo.VimAutomation.ViCore.Impl.V1.VM
{
   /// <summary>
   /// A snapshot of a VM, from the VM's tree of snapshots: its Id is the snapshot's managed object
   /// reference ("VirtualMachineSnapshot-..."), its Uid that Id under the connection.
   /// </summary>
   public class SnapshotImpl : VIObjectCoreImpl, SnapshotInterop
   {
      public SnapshotImpl(VIAutomation client, Vim.VirtualMachineSnapshotTree tree) : base(client, tree.Snapshot.ToString(), "Snapshot")
      {
         Name = tree.Name;
      }

      public string Name { get; }

      public override string ToString()
      {
         return Name;
      }
   }
}
