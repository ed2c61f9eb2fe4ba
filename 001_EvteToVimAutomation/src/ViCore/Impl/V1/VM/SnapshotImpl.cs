using EvteTo.VimAutomation.Sdk.Types.V1;
using EvteTo.VimAutomation.ViCore.Interop.V1;
using EvteTo.VimAutomation.ViCore.Interop.V1.VM;

namespace EvteTo.VimAutomation.ViCore.Impl.V1.VM
{
   /// <summary>
   /// A snapshot of a VM, from the VM's tree of snapshots: its Id is the snapshot's managed object
   /// reference ("VirtualMachineSnapshot-..."), its Uid that Id under the connection.
   /// </summary>
   public class SnapshotImpl : VIObjectImpl, SnapshotInterop
   {
      private readonly Vim.VirtualMachineSnapshotTree _tree;

      public SnapshotImpl(VIAutomation client, Vim.VirtualMachineSnapshotTree tree) : base(client)
      {
         _tree = tree;
         Uid = DistinguishedName.AppendRdn(client.ConnectionId, "Snapshot", Id);
      }

      public override string Name
      {
         get { return _tree.Name; }
      }

      public override string Id
      {
         get { return _tree.Snapshot.ToString(); }
      }
   }
}
