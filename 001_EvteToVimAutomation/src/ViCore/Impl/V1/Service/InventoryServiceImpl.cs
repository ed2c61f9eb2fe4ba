/*
 * Finds inventory objects and narrows them in fixed stages. The base Find applies ids, names and
 * locations. RelatedTo keeps only the objects tied to the given related objects. The tagging
 * service then filters by tag, and the host lookups also filter by state. All lookups share one
 * tagging service, created with the client in the constructor. The stream methods return lazy
 * sequences, while GetInventory and GetVMHost build lists at once.
 */
using System.Collections.Generic;
using System.Linq;
using EvteTo.VimAutomation.Sdk.Util10;
using EvteTo.VimAutomation.ViCore.Interop.V1;
using EvteTo.VimAutomation.ViCore.Interop.V1.DatastoreManagement;
using EvteTo.VimAutomation.ViCore.Interop.V1.Inventory;
using EvteTo.VimAutomation.ViCore.Interop.V1.Service;
using EvteTo.VimAutomation.ViCore.Interop.V1.Tagging;
using EvteTo.VimAutomation.ViCore.Types.V1.Host;

namespace EvteTo.VimAutomation.ViCore.Impl.V1.Service
{
   internal class InventoryServiceImpl : VimServiceBase, InventoryService
   {
      public InventoryServiceImpl(VIAutomation client) : base(client)
      {
         // A single tagging service is created per inventory service and reused by every tag
         // filter below.
         TaggingService = new TaggingServiceImpl(client);
      }

      public TaggingService TaggingService { get; }

      public List<VIObjectInterop> GetInventory(string[] id, string[] name, IEnumerable<VIObjectInterop> location, bool recursive)
      {
         // By id also the objects of the kinds outside the inventory (such as snapshots).
         return Find<VIObjectInterop>(id.IsEmpty() ? typeof(Vim.ManagedEntity) : typeof(Vim.ViewBase), id, name, location, recursive).ToList();
      }

      /// <summary>
      /// A datacenter holds an object when it is one of the object's ancestors.
      /// </summary>
      public IEnumerable<DatacenterInterop> GetDatacenterStream(string[] id, string[] name, IEnumerable<VIContainerInterop> location, bool recursive,
         IEnumerable<VirtualMachineInterop> vm, IEnumerable<ClusterInterop> cluster, IEnumerable<VMHostInterop> vmHost, IEnumerable<TagInterop> tag)
      {
         // Find applies ids, names and the container locations before any relation filter.
         var datacenters = Find<DatacenterInterop>(typeof(Vim.Datacenter), id, name, location, recursive);
         // For every related VM, cluster or host, the ancestors of its reference are computed, and
         // a datacenter is kept when it appears among them.
         datacenters = RelatedTo(datacenters, related => Ancestors(ViewConverter.ToMoRef(related.Id)), vm, cluster, vmHost);
         // Tag filtering runs last, on objects that already passed the relation filter.
         return TaggingService.FilterStreamByTag(datacenters, tag);
      }

      /// <summary>
      /// A cluster holds a host when it is one of the host's ancestors; a VM through its host.
      /// </summary>
      public IEnumerable<ClusterInterop> GetClusterStream(string[] id, string[] name, IEnumerable<VIContainerInterop> location, bool recursive,
         VMHostInterop[] vmHost, VirtualMachineInterop[] vm, IEnumerable<TagInterop> tag = null)
      {
         var clusters = Find<ClusterInterop>(typeof(Vim.ClusterComputeResource), id, name, location, recursive);
         // For each related host or VM, its hosts are resolved and all of their ancestors
         // collected, so a cluster matches through the hosts it holds.
         clusters = RelatedTo(clusters, related => HostsOf(related).SelectMany(Ancestors), vmHost, vm);
         return TaggingService.FilterStreamByTag(clusters, tag);
      }

      public IEnumerable<VMHostInterop> GetVMHostStream(string[] id, string[] name, IEnumerable<VIObjectInterop> location, bool recursive,
         IEnumerable<StorageResourceInterop> datastore, VMHostState[] state, IEnumerable<ResourcePoolInterop> resourcePool, IEnumerable<VirtualMachineInterop> vm)
      {
         // Only container locations are used as search roots; other location objects are left for
         // the relation filter.
         var hosts = Find<VMHostInterop>(typeof(Vim.HostSystem), id, name, location?.OfType<VIContainerInterop>(), recursive);
         // Non-container locations, such as a datastore, count as related objects, and their hosts
         // are matched like those of the datastore, pool and VM arguments.
         hosts = RelatedTo(hosts, HostsOf, location?.Where(related => !(related is VIContainerInterop)), datastore, resourcePool, vm);
         // An empty state list keeps every host; otherwise the host's derived state must be one of
         // the given states.
         return hosts.Where(host => state.IsEmpty() || state.Contains(host.State));
      }

      public IEnumerable<VMHostInterop> GetVMHostStream(string[] name, IEnumerable<VIObjectInterop> location, bool recursive,
         IEnumerable<StorageResourceInterop> datastore, VMHostState[] state, IEnumerable<ResourcePoolInterop> resourcePool,
         IEnumerable<VirtualMachineInterop> vm, IEnumerable<TagInterop> tag)
      {
         // This overload has no id parameter and passes null ids to the main stream, then filters
         // by tag.
         return TaggingService.FilterStreamByTag(GetVMHostStream(null, name, location, recursive, datastore, state, resourcePool, vm), tag);
      }

      public List<VMHostInterop> GetVMHost(IEnumerable<string> id, string[] name, IEnumerable<VIObjectInterop> location, bool recursive,
         IEnumerable<StorageResourceInterop> datastore, VMHostState[] state, IEnumerable<ResourcePoolInterop> resourcePool,
         IEnumerable<VirtualMachineInterop> vm, IEnumerable<TagInterop> tag)
      {
         // Ids are copied into an array when given, and the list is built at once after tag
         // filtering.
         return TaggingService.FilterStreamByTag(GetVMHostStream(id?.ToArray(), name, location, recursive, datastore, state, resourcePool, vm), tag).ToList();
      }
   }
}
