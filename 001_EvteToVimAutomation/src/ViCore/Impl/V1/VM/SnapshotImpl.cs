using EvteTo.VimAutomation.Sdk.Types.V1;
using EvteTo.VimAutomation.ViCore.Interop.V1;
using EvteTo.VimAutomation.ViCore.Interop.V1.VM;

namespace EvteTo.VimAutomation.ViCore.Impl.V1.VM
{
   /// <summary>
   /// A snapshot in a VM's snapshot tree; its Id is the snapshot's managed object reference.
   /// </summary>
   public class SnapshotImpl : SnapshotInterop
   {
      private readonly VIAutomation _client;

      public SnapshotImpl(VIAutomation client, Vim.VirtualMachineSnapshotTree tree)
      {
         _client = client;
         Name = tree.Name;
         Id = tree.Snapshot.ToString();
      }

      public string Name { get; }

      public string Id { get; }

      public string Uid
      {
         get { return DistinguishedName.AppendRdn(_client.ConnectionId, "Snapshot", Id); }
      }

      // Left out of what PowerShell shows.
      VIAutomation VIObjectCoreInterop.Client
      {
         get { return _client; }
      }

      public override string ToString()
      {
         return Name;
      }
   }
}
