// Stands in for the platform's web-services client library: the views of the inventory tree (folders, datacenters,
// compute resources and clusters, resource pools, datastore clusters, distributed switches and their port groups)
// and the links between the entities.
namespace EvteTo.Vim
{
   public enum HostSystemConnectionState { connected, notResponding, disconnected }

   public partial class ManagedEntity
   {
      // The entity this one is placed in; null for the root folder.
      public ManagedObjectReference Parent { get; set; }
   }

   public partial class Folder : ManagedEntity
   {
      public Folder(VimClient client, ManagedObjectReference moRef) : base(client, moRef)
      {
      }

      public ManagedObjectReference[] ChildEntity { get; set; } = new ManagedObjectReference[0];
   }

   // A datastore cluster: a folder of datastores.
   public partial class StoragePod : Folder
   {
      public StoragePod(VimClient client, ManagedObjectReference moRef) : base(client, moRef)
      {
      }
   }

   // Its four folders are children of the datacenter and hold its VMs, hosts, datastores and networks.
   public partial class Datacenter : ManagedEntity
   {
      public Datacenter(VimClient client, ManagedObjectReference moRef) : base(client, moRef)
      {
      }

      public ManagedObjectReference VmFolder { get; set; }

      public ManagedObjectReference HostFolder { get; set; }

      public ManagedObjectReference DatastoreFolder { get; set; }

      public ManagedObjectReference NetworkFolder { get; set; }
   }

   // A standalone host's compute resource, or a cluster's (ClusterComputeResource): its hosts and its root pool.
   public partial class ComputeResource : ManagedEntity
   {
      public ComputeResource(VimClient client, ManagedObjectReference moRef) : base(client, moRef)
      {
      }

      public ManagedObjectReference[] Host { get; set; } = new ManagedObjectReference[0];

      public ManagedObjectReference ResourcePool { get; set; }
   }

   public partial class ClusterComputeResource : ComputeResource
   {
      public ClusterComputeResource(VimClient client, ManagedObjectReference moRef) : base(client, moRef)
      {
      }
   }

   public partial class ResourcePool : ManagedEntity
   {
      public ResourcePool(VimClient client, ManagedObjectReference moRef) : base(client, moRef)
      {
      }

      public ManagedObjectReference[] ChildResourcePool { get; set; } = new ManagedObjectReference[0];

      public ManagedObjectReference[] Vm { get; set; } = new ManagedObjectReference[0];
   }

   public partial class Network : ManagedEntity
   {
      public Network(VimClient client, ManagedObjectReference moRef) : base(client, moRef)
      {
      }

      // The hosts that reach this network.
      public ManagedObjectReference[] Host { get; set; } = new ManagedObjectReference[0];
   }

   public partial class DistributedVirtualPortgroup : Network
   {
      public DistributedVirtualPortgroup(VimClient client, ManagedObjectReference moRef) : base(client, moRef)
      {
      }
   }

   public partial class DistributedVirtualSwitch : ManagedEntity
   {
      public DistributedVirtualSwitch(VimClient client, ManagedObjectReference moRef) : base(client, moRef)
      {
      }

      public DVSSummary Summary { get; set; }

      public ManagedObjectReference[] Portgroup { get; set; } = new ManagedObjectReference[0];
   }

   public partial class DVSSummary : DynamicData
   {
      public ManagedObjectReference[] HostMember { get; set; }
   }

   public partial class HostRuntimeInfo
   {
      public HostSystemConnectionState ConnectionState { get; set; }
      public bool InMaintenanceMode { get; set; }
   }

   public partial class VirtualMachineConfigInfo
   {
      public bool Template { get; set; }
   }

   public partial class VirtualMachineRuntimeInfo
   {
      public ManagedObjectReference Host { get; set; }
   }

   public partial class Datastore
   {
      // The hosts that mount this datastore.
      public DatastoreHostMount[] Host { get; set; } = new DatastoreHostMount[0];
   }

   public partial class DatastoreHostMount : DynamicData
   {
      public ManagedObjectReference Key { get; set; }
   }
}
