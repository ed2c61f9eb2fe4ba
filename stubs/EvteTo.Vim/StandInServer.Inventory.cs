// Stands in for the platform's management server: the inventory tree read from the XML inventory, and the search
// of the entities under one entity.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;

namespace EvteTo.Vim
{
   public partial class StandInServer
   {
      // Links to entities that may come later in the file (a VM's host and pool, a datastore's hosts, a switch's
      // members), made once every entity exists.
      private readonly List<Action> links = new List<Action>();

      private readonly ManagedObjectReference rootFolder = new ManagedObjectReference("Folder", "group-d1");

      // The root folder holds the <datacenter> and <folder> elements of the server. A server whose hosts, datastores
      // and VMs stand directly in it, as a host's own inventory does, holds them in the datacenter "ha-datacenter".
      private void ReadInventory(XElement server)
      {
         var root = AddEntity(new Folder(null, rootFolder) { Name = "Datacenters", ChildType = FolderChildTypes[""] }, null);
         if (server.Elements("datacenter").Any() || server.Elements("folder").Any())
         {
            ReadChildren(server, kind => root, null);
         }
         else
         {
            ReadDatacenter(server, root, "ha-datacenter");
         }
         links.ForEach(link => link());
      }

      private void ReadDatacenter(XElement e, Folder parent, string id = null)
      {
         var dc = AddEntity(new Datacenter(null, Ref("Datacenter", id ?? Text(e, "id"))) { Name = id ?? Text(e, "name") }, parent);
         var folders = new[] { "vm", "host", "datastore", "network" }.ToDictionary(kind => kind,
            kind => AddEntity(new Folder(null, Ref("Folder", "group-" + kind[0] + NewId())) { Name = kind, ChildType = FolderChildTypes[kind] }, dc));
         dc.VmFolder = folders["vm"].MoRef;
         dc.HostFolder = folders["host"].MoRef;
         dc.DatastoreFolder = folders["datastore"].MoRef;
         dc.NetworkFolder = folders["network"].MoRef;
         ReadChildren(e, kind => folders[kind], dc);
      }

      // parentFor gives the folder that holds an element of a kind (vm, host, datastore or network); inside a
      // datacenter a <folder> says its kind with type="...".
      private void ReadChildren(XElement e, Func<string, Folder> parentFor, Datacenter dc)
      {
         foreach (var child in e.Elements())
         {
            switch (child.Name.LocalName)
            {
               case "datacenter":
                  ReadDatacenter(child, parentFor(null));
                  break;
               case "folder":
                  var folder = AddEntity(new Folder(null, Ref("Folder", Text(child, "id"))) { Name = Text(child, "name") }, parentFor(Text(child, "type")));
                  ReadChildren(child, kind => folder, dc);
                  break;
               case "host":
                  ReadComputeResource(new ComputeResource(null, Ref("ComputeResource", "domain-s" + NewId())) { Name = Text(child, "name") },
                     parentFor("host"), new[] { child }, child);
                  break;
               case "cluster":
                  ReadComputeResource(new ClusterComputeResource(null, Ref("ClusterComputeResource", Text(child, "id"))) { Name = Text(child, "name") },
                     parentFor("host"), child.Elements("host"), child);
                  break;
               case "vm":
                  ReadVm(child, parentFor("vm"), dc);
                  break;
               case "vmFile":
                  ReadVmFile(child, dc);
                  break;
               case "datastore":
                  var ds = AddEntity(NewDatastore(child), parentFor("datastore"));
                  ReadFiles(ds, child);
                  links.Add(() => ds.Host = HostIds(child, dc).Select(host => new DatastoreHostMount { Key = host }).ToArray());
                  break;
               case "datastoreCluster":
                  var pod = AddEntity(new StoragePod(null, Ref("StoragePod", Text(child, "id"))) { Name = Text(child, "name"), ChildType = FolderChildTypes["pod"] },
                     parentFor("datastore"));
                  ReadChildren(child, kind => pod, dc);
                  break;
               case "distributedSwitch":
                  ReadSwitch(child, parentFor("network"), dc);
                  break;
               case "network":
                  ReadNetwork(child, parentFor("network"), dc);
                  break;
            }
         }
      }

      // A compute resource's hosts, and its root pool "Resources" with the <resourcePool> elements inside it.
      private void ReadComputeResource(ComputeResource resource, Folder parent, IEnumerable<XElement> hosts, XElement pools)
      {
         AddEntity(resource, parent);
         resource.Host = hosts.Select(h => ReadHostSettings(ReadHostConfig(h, AddEntity(NewHost(h), resource)), h).MoRef).ToArray();
         var root = AddEntity(new ResourcePool(null, Ref("ResourcePool", "resgroup-" + NewId())) { Name = "Resources" }, resource);
         resource.ResourcePool = root.MoRef;
         ReadPools(pools, root);
      }

      private void ReadPools(XElement e, ResourcePool parent)
      {
         foreach (var p in e.Elements("resourcePool"))
         {
            var pool = AddEntity(new ResourcePool(null, Ref("ResourcePool", Text(p, "id"))) { Name = Text(p, "name") }, parent);
            parent.ChildResourcePool = parent.ChildResourcePool.Append(pool.MoRef).ToArray();
            ReadPools(p, pool);
         }
      }

      // A VM runs on its host="..." (else the datacenter's first host), in its pool="..." (else the root pool of
      // its host's compute resource).
      private void ReadVm(XElement v, Folder folder, Datacenter dc)
      {
         var vm = AddEntity(NewVm(v), folder);
         links.Add(() =>
         {
            var host = Text(v, "host") is string id ? Ref("HostSystem", id) : HostIds(null, dc).First();
            vm.Runtime.Host = host;
            var pool = (ResourcePool)Lookup(Text(v, "pool") is string poolId
               ? Ref("ResourcePool", poolId)
               : ((ComputeResource)Lookup(((ManagedEntity)Lookup(host)).Parent)).ResourcePool);
            pool.Vm = pool.Vm.Append(vm.MoRef).ToArray();
         });
         links.Add(() => ReadDevices(vm, v, dc));
      }

      private void ReadSwitch(XElement s, Folder folder, Datacenter dc)
      {
         var dvs = AddEntity(new DistributedVirtualSwitch(null, Ref("DistributedVirtualSwitch", Text(s, "id"))) { Name = Text(s, "name") }, folder);
         var portGroups = s.Elements("portGroup").Select(p =>
            AddEntity(new DistributedVirtualPortgroup(null, Ref("DistributedVirtualPortgroup", Text(p, "id"))) { Name = Text(p, "name") }, folder)).ToArray();
         dvs.Portgroup = portGroups.Select(p => p.MoRef).ToArray();
         ReadPorts(dvs, s, portGroups);
         links.Add(() =>
         {
            var members = HostIds(s, dc).ToArray();
            dvs.Summary = new DVSSummary { HostMember = members };
            foreach (var portGroup in portGroups)
            {
               portGroup.Host = members;
            }
         });
      }

      // The hosts of hosts="..." on the element, else every host of the datacenter.
      private IEnumerable<ManagedObjectReference> HostIds(XElement e, Datacenter dc) => Text(e, "hosts") == null
         ? Descendants(dc.MoRef).Where(moRef => objects[moRef] is HostSystem)
         : Names(e, "hosts").Select(id => Ref("HostSystem", id));

      // The entity goes into its parent's children when the parent is a folder; a new folder holds its parent's kinds.
      private T AddEntity<T>(T entity, ManagedEntity parent) where T : ManagedEntity
      {
         if (parent != null)
         {
            entity.Parent = parent.MoRef;
         }
         if (parent is Folder folder)
         {
            folder.ChildEntity = folder.ChildEntity.Append(entity.MoRef).ToArray();
            if (entity is Folder child && child.ChildType == null)
            {
               child.ChildType = folder.ChildType;
            }
         }
         Add(entity);
         return entity;
      }

      // Every entity under this one, each once: a folder's children, a datacenter's folders, a compute resource's
      // hosts and root pool, a pool's child pools and VMs.
      private IEnumerable<ManagedObjectReference> Descendants(ManagedObjectReference moRef)
      {
         var found = new List<ManagedObjectReference>();
         var seen = new HashSet<ManagedObjectReference> { moRef };
         var next = new Queue<ManagedObjectReference>(Children(Lookup(moRef)));
         while (next.Count > 0)
         {
            var child = next.Dequeue();
            if (seen.Add(child))
            {
               found.Add(child);
               foreach (var grandChild in Children(objects[child]))
               {
                  next.Enqueue(grandChild);
               }
            }
         }
         return found;
      }

      // The entity itself or the nearest entity above it that matches; null when none does.
      private ManagedEntity Ancestor(ManagedEntity entity, Func<ManagedEntity, bool> match)
      {
         while (entity != null && !match(entity))
         {
            entity = entity.Parent == null ? null : (ManagedEntity)objects[entity.Parent];
         }
         return entity;
      }

      // The datacenter of the entity (a datacenter is its own); null for the root folder and folders of datacenters.
      private Datacenter DatacenterOf(ManagedEntity entity) => (Datacenter)Ancestor(entity, e => e is Datacenter);

      // The entity of the kind and name under the root entity, or null.
      private T Named<T>(ManagedEntity root, string name) where T : ManagedEntity =>
         Descendants(root.MoRef).Select(moRef => objects[moRef]).OfType<T>().FirstOrDefault(entity => entity.Name == name);

      private static IEnumerable<ManagedObjectReference> Children(ViewBase view)
      {
         switch (view)
         {
            case Folder folder:
               return folder.ChildEntity;
            case Datacenter dc:
               return new[] { dc.VmFolder, dc.HostFolder, dc.DatastoreFolder, dc.NetworkFolder };
            case ComputeResource resource:
               return resource.Host.Append(resource.ResourcePool);
            case ResourcePool pool:
               return pool.ChildResourcePool.Concat(pool.Vm);
            default:
               return Enumerable.Empty<ManagedObjectReference>();
         }
      }

      private static ManagedObjectReference Ref(string type, string value) => new ManagedObjectReference(type, value);
   }
}
