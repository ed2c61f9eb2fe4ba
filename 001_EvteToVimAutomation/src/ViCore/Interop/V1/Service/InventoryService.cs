using System.Collections.Generic;
using EvteTo.VimAutomation.ViCore.Interop.V1.DatastoreManagement;
using EvteTo.VimAutomation.ViCore.Interop.V1.Inventory;
using EvteTo.VimAutomation.ViCore.Interop.V1.Tagging;
using EvteTo.VimAutomation.ViCore.Types.V1.Host;

namespace EvteTo.VimAutomation.ViCore.Interop.V1.Service
{
   /// <summary>
   /// The inventory of one connection. Each query takes ids, or else names (with wildcards) of objects
   /// under the locations (all of them when none is given; direct children only when not recursive)
   /// that relate to every kind of related object given (to any one of its kind). An id that names
   /// nothing is reported through the error service as ManagedObjectNotFound and the stream goes on.
   /// </summary>
   public interface InventoryService
   {
      TaggingService TaggingService { get; }

      /// <summary>
      /// Objects of every kind the module knows.
      /// </summary>
      List<VIObjectInterop> GetInventory(string[] id, string[] name, IEnumerable<VIObjectInterop> location, bool recursive);

      /// <summary>
      /// Datacenters that hold the VMs, clusters and hosts.
      /// </summary>
      IEnumerable<DatacenterInterop> GetDatacenterStream(string[] id, string[] name, IEnumerable<VIContainerInterop> location, bool recursive,
         IEnumerable<VirtualMachineInterop> vm, IEnumerable<ClusterInterop> cluster, IEnumerable<VMHostInterop> vmHost, IEnumerable<TagInterop> tag);

      /// <summary>
      /// Clusters that hold the hosts, and the hosts the VMs run on.
      /// </summary>
      IEnumerable<ClusterInterop> GetClusterStream(string[] id, string[] name, IEnumerable<VIContainerInterop> location, bool recursive,
         VMHostInterop[] vmHost, VirtualMachineInterop[] vm, IEnumerable<TagInterop> tag = null);

      /// <summary>
      /// Hosts by id.
      /// </summary>
      IEnumerable<VMHostInterop> GetVMHostStream(string[] id, string[] name, IEnumerable<VIObjectInterop> location, bool recursive,
         IEnumerable<StorageResourceInterop> datastore, VMHostState[] state, IEnumerable<ResourcePoolInterop> resourcePool, IEnumerable<VirtualMachineInterop> vm);

      /// <summary>
      /// Hosts in one of the states that mount the datastores and run the VMs (of the pools). A
      /// distributed switch among the locations stands for its member hosts.
      /// </summary>
      IEnumerable<VMHostInterop> GetVMHostStream(string[] name, IEnumerable<VIObjectInterop> location, bool recursive,
         IEnumerable<StorageResourceInterop> datastore, VMHostState[] state, IEnumerable<ResourcePoolInterop> resourcePool,
         IEnumerable<VirtualMachineInterop> vm, IEnumerable<TagInterop> tag);

      /// <summary>
      /// Hosts by id (all of them when null) as a list, narrowed as above.
      /// </summary>
      List<VMHostInterop> GetVMHost(IEnumerable<string> id, string[] name, IEnumerable<VIObjectInterop> location, bool recursive,
         IEnumerable<StorageResourceInterop> datastore, VMHostState[] state, IEnumerable<ResourcePoolInterop> resourcePool,
         IEnumerable<VirtualMachineInterop> vm, IEnumerable<TagInterop> tag);
   }
}
