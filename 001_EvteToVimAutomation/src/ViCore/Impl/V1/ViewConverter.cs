using System;
using System.Collections.Generic;
using System.Linq;
using EvteTo.VimAutomation.ViCore.Impl.V1.ContentLibrary;
using EvteTo.VimAutomation.ViCore.Impl.V1.DatastoreManagement;
using EvteTo.VimAutomation.ViCore.Impl.V1.Host.Networking;
using EvteTo.VimAutomation.ViCore.Impl.V1.Inventory;
using EvteTo.VimAutomation.ViCore.Impl.V1.Service;
using EvteTo.VimAutomation.ViCore.Impl.V1.VM;
using EvteTo.VimAutomation.ViCore.Interop.V1;

namespace EvteTo.VimAutomation.ViCore.Impl.V1
{
   /// <summary>
   /// The one place where the server's views become the module's objects, and ids managed object
   /// references again: one entry for each kind of view the module hands out. The inventory finds every
   /// kind listed here by id, and the entities also by name and location; name lookups
   /// (ObnArgumentTransformation) find the others, such as snapshots, through finders of their own.
   /// </summary>
   public static class ViewConverter
   {
      private static readonly Dictionary<Type, Func<VIAutomation, Vim.ViewBase, VIObjectInterop>> Objects =
         new Dictionary<Type, Func<VIAutomation, Vim.ViewBase, VIObjectInterop>>
         {
            [typeof(Vim.Folder)] = (client, view) => new FolderImpl(client, (Vim.Folder)view),
            [typeof(Vim.Datacenter)] = (client, view) => new DatacenterImpl(client, (Vim.Datacenter)view),
            [typeof(Vim.ClusterComputeResource)] = (client, view) => new ClusterImpl(client, (Vim.ClusterComputeResource)view),
            [typeof(Vim.HostSystem)] = (client, view) => new VMHostImpl(client, (Vim.HostSystem)view),
            [typeof(Vim.ResourcePool)] = (client, view) => new ResourcePoolImpl(client, (Vim.ResourcePool)view),
            [typeof(Vim.VirtualMachine)] = (client, view) => ((Vim.VirtualMachine)view).Config.Template
               ? new TemplateImpl(client, (Vim.VirtualMachine)view)
               : (VIObjectInterop)new VirtualMachineImpl(client, (Vim.VirtualMachine)view),
            [typeof(Vim.Datastore)] = (client, view) => new DatastoreImpl(client, (Vim.Datastore)view),
            [typeof(Vim.StoragePod)] = (client, view) => new DatastoreClusterImpl(client, (Vim.StoragePod)view),
            [typeof(Vim.DistributedVirtualSwitch)] = (client, view) => new DistributedSwitchImpl(client, (Vim.DistributedVirtualSwitch)view),
            [typeof(Vim.DistributedVirtualPortgroup)] = (client, view) => new DistributedPortGroupImpl(client, (Vim.DistributedVirtualPortgroup)view),
            [typeof(Vim.ContentLibrary)] = (client, view) => new ContentLibraryImpl(client, (Vim.ContentLibrary)view),
            [typeof(Vim.ContentLibraryItem)] = (client, view) => new ContentLibraryItemImpl(client, (Vim.ContentLibraryItem)view),
            [typeof(Vim.VirtualMachineSnapshot)] = (client, view) => new SnapshotImpl(client, TreeOf(client, (Vim.VirtualMachineSnapshot)view)),
         };

      /// <summary>
      /// The snapshot's tree among its VM's snapshots.
      /// </summary>
      private static Vim.VirtualMachineSnapshotTree TreeOf(VIAutomation client, Vim.VirtualMachineSnapshot snapshot)
      {
         var vm = (Vim.VirtualMachine)VimServiceBase.Call(() => client.VimClient.GetView(snapshot.Vm, null));
         return VimServiceBase.Snapshots(vm.Snapshot.RootSnapshotList).First(tree => tree.Snapshot.Equals(snapshot.MoRef));
      }

      /// <summary>
      /// The module's object of the view; null for a kind the module does not hand out (such as a
      /// standalone host's compute resource).
      /// </summary>
      public static VIObjectInterop ToObject(VIAutomation client, Vim.ViewBase view)
      {
         return Objects.TryGetValue(view.GetType(), out var create) ? create(client, view) : null;
      }

      /// <summary>
      /// The module's object of the reference, as the client's server holds it now; null as above.
      /// </summary>
      public static VIObjectInterop ToObject(VIAutomation client, Vim.ManagedObjectReference moRef)
      {
         return ToObject(client, VimServiceBase.Call(() => client.VimClient.GetView(moRef, null)));
      }

      /// <summary>
      /// The managed object reference of an object's Id ("Type-value"); null for text that is none.
      /// </summary>
      public static Vim.ManagedObjectReference ToMoRef(string id)
      {
         int dash = id?.IndexOf('-') ?? -1;
         return dash <= 0 || dash == id.Length - 1 ? null : new Vim.ManagedObjectReference(id.Substring(0, dash), id.Substring(dash + 1));
      }
   }
}
