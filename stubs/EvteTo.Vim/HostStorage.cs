// Stands in for the platform's web-services client library and its server: a host's storage capabilities, its SCSI
// LUNs with their paths and multipath policies (storage system), the datastores it creates on LUNs or on the NFS
// exports its server reaches (datastore system), and what they do on their calls.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;

namespace EvteTo.Vim
{
   public partial class HostSystem
   {
      public HostCapability Capability { get; set; } = new HostCapability();
   }

   // The file systems the host can create datastores of, and the block sizes of its VMFS datastores.
   public partial class HostCapability : DynamicData
   {
      public string[] SupportedNfsVersion { get; set; } = new string[0];
      public int[] SupportedVmfsMajorVersion { get; set; } = new int[0];
      public int[] SupportedVmfsBlockSizeMB { get; set; } = new int[0];
   }

   public partial class HostStorageSystem : HostManager
   {
      public HostStorageSystem(VimClient client, ManagedObjectReference moRef) : base(client, moRef)
      {
      }

      public HostScsiLun[] ScsiLun { get; set; } = new HostScsiLun[0];

      // Fixed needs a preferred path of the LUN; the round-robin limits (0: off) belong to RoundRobin. A null limit
      // stays as it is.
      public void SetMultipathLunPolicy(string lunId, HostMultipathPolicy policy) => Change<HostStorageSystem>(system =>
      {
         var lun = system.Lun(lunId);
         if (!new[] { "Fixed", "MostRecentlyUsed", "RoundRobin" }.Contains(policy.Policy))
         {
            throw new VimFaultException("InvalidArgument", $"'{policy.Policy}' is not a multipath policy.");
         }
         if (policy.Policy == "Fixed" && !lun.Path.Any(p => p.Name == policy.Prefer))
         {
            throw new VimFaultException("NotFound", $"The LUN '{lunId}' has no path named '{policy.Prefer}'.");
         }
         if (policy.Policy != "RoundRobin" && (policy.CommandsToSwitchPath != null || policy.BlocksToSwitchPath != null))
         {
            throw new VimFaultException("InvalidArgument", $"The round-robin limits apply to the RoundRobin policy only, not to {policy.Policy}.");
         }
         if (policy.CommandsToSwitchPath < 0 || policy.BlocksToSwitchPath < 0)
         {
            throw new VimFaultException("InvalidArgument", "A round-robin limit is 0 (off) or more.");
         }
         lun.Policy = new HostMultipathPolicy
         {
            Policy = policy.Policy,
            Prefer = policy.Policy == "Fixed" ? policy.Prefer : null,
            CommandsToSwitchPath = policy.CommandsToSwitchPath ?? lun.Policy.CommandsToSwitchPath,
            BlocksToSwitchPath = policy.BlocksToSwitchPath ?? lun.Policy.BlocksToSwitchPath,
         };
      });

      // A dead path cannot be brought back.
      public void EnableMultipathPath(string pathName) => Change<HostStorageSystem>(system =>
      {
         var path = system.Path(pathName);
         if (path.PathState == "dead")
         {
            throw new VimFaultException("InvalidState", $"The path '{pathName}' is dead.");
         }
         path.PathState = "active";
      });

      public void DisableMultipathPath(string pathName) => Change<HostStorageSystem>(system => system.Path(pathName).PathState = "disabled");

      internal HostScsiLun Lun(string canonicalName) => ScsiLun.FirstOrDefault(l => l.CanonicalName == canonicalName)
         ?? throw new VimFaultException("NotFound", $"The host '{host.Name}' has no LUN '{canonicalName}'.");

      private HostMultipathPath Path(string name) => ScsiLun.SelectMany(l => l.Path).FirstOrDefault(p => p.Name == name)
         ?? throw new VimFaultException("NotFound", $"The host '{host.Name}' has no LUN path '{name}'.");
   }

   // Datastore: the VMFS datastore on this LUN, if any.
   public partial class HostScsiLun : DynamicData
   {
      public string CanonicalName { get; set; }
      public long CapacityMB { get; set; }
      public ManagedObjectReference Datastore { get; set; }
      public HostMultipathPolicy Policy { get; set; }
      public HostMultipathPath[] Path { get; set; } = new HostMultipathPath[0];
   }

   // Policy: Fixed (I/O goes through the Prefer path), MostRecentlyUsed or RoundRobin (switching path after so many
   // commands or 512-byte blocks).
   public partial class HostMultipathPolicy : DynamicData
   {
      public string Policy { get; set; }
      public string Prefer { get; set; }
      public int? CommandsToSwitchPath { get; set; }
      public int? BlocksToSwitchPath { get; set; }
   }

   // PathState: active, standby, disabled or dead.
   public partial class HostMultipathPath : DynamicData
   {
      public string Name { get; set; }
      public string PathState { get; set; }
   }

   public partial class HostDatastoreSystem : HostManager
   {
      public HostDatastoreSystem(VimClient client, ManagedObjectReference moRef) : base(client, moRef)
      {
      }

      // An NFS datastore on an export the server reaches; version 4.1 is needed for Kerberos and for several
      // remote hosts. The datastore of the same name and export that other hosts mount is mounted on this one too.
      public ManagedObjectReference CreateNasDatastore(HostNasVolumeSpec spec) => Change<HostDatastoreSystem, ManagedObjectReference>(system =>
      {
         string version = spec.Version ?? "3";
         system.AssertSupported(system.host.Capability.SupportedNfsVersion.Contains(version), "NFS " + version);
         if (version != "4.1" && (spec.Kerberos || spec.RemoteHostNames.Length > 1))
         {
            throw new VimFaultException("InvalidArgument", "Kerberos and more than one remote host need NFS 4.1.");
         }
         var export = system.server.NfsExport(spec.RemoteHostNames, spec.RemotePath);
         var mounted = system.server.Mount(system.host, spec.LocalPath, export);
         if (mounted != null)
         {
            return mounted;
         }
         var datastore = system.server.AddDatastore(system.host, spec.LocalPath, version == "4.1" ? "NFS41" : "NFS", export.CapacityMB, export.FreeMB);
         ((Datastore)system.server.Lookup(datastore)).Info.Export = export;
         return datastore;
      });

      // A VMFS datastore that takes a whole LUN of the host, in the newest VMFS version the host supports unless one
      // is given; every host that reaches the LUN mounts it.
      public ManagedObjectReference CreateVmfsDatastore(VmfsDatastoreCreateSpec spec) => Change<HostDatastoreSystem, ManagedObjectReference>(system =>
      {
         var capability = system.host.Capability;
         int version = spec.MajorVersion ?? capability.SupportedVmfsMajorVersion.DefaultIfEmpty().Max();
         system.AssertSupported(capability.SupportedVmfsMajorVersion.Contains(version), "VMFS " + version);
         system.AssertSupported(capability.SupportedVmfsBlockSizeMB.Contains(spec.BlockSizeMB), $"a VMFS block size of {spec.BlockSizeMB} MB");
         var lun = ((HostStorageSystem)system.server.Lookup(system.host.ConfigManager.StorageSystem)).Lun(spec.Lun);
         if (lun.Datastore != null)
         {
            throw new VimFaultException("ResourceInUse", $"The LUN '{spec.Lun}' already holds a datastore.");
         }
         var datastore = system.server.AddDatastore(system.host, spec.DatastoreName, "VMFS", lun.CapacityMB, lun.CapacityMB);
         system.server.ShareLun(spec.Lun, datastore);
         return datastore;
      });

      private void AssertSupported(bool supported, string what)
      {
         if (!supported)
         {
            throw new VimFaultException("NotSupported", $"The host '{host.Name}' does not support {what}.");
         }
      }
   }

   // The export of an NFS datastore, on the server's own object.
   public partial class DatastoreInfo
   {
      internal StandInServer.Export Export;
   }

   // Version: "3" (when null) or "4.1".
   public partial class HostNasVolumeSpec : DynamicData
   {
      public string[] RemoteHostNames { get; set; }
      public string RemotePath { get; set; }
      public string LocalPath { get; set; }
      public bool ReadOnly { get; set; }
      public bool Kerberos { get; set; }
      public string Version { get; set; }
   }

   // Lun: the canonical name of the LUN.
   public partial class VmfsDatastoreCreateSpec : DynamicData
   {
      public string DatastoreName { get; set; }
      public string Lun { get; set; }
      public int? MajorVersion { get; set; }
      public int BlockSizeMB { get; set; }
   }

   public partial class StandInServer
   {
      // The exports of the NFS servers this server reaches: <nfsExport host="..." path="..." capacityGB="..." freeGB="..."/>.
      private readonly List<Export> nfsExports = new List<Export>();

      internal class Export
      {
         internal string[] Hosts;
         internal string Path;
         internal long CapacityMB;
         internal long FreeMB;
      }

      // Every remote host must export the path (NFS 4.1 reaches one export through several server addresses).
      internal Export NfsExport(string[] remoteHosts, string remotePath) =>
         nfsExports.FirstOrDefault(e => e.Path == remotePath && remoteHosts.All(h => e.Hosts.Contains(h, StringComparer.OrdinalIgnoreCase)))
            ?? throw new VimFaultException("NotFound", $"The NFS server {string.Join(", ", remoteHosts)} does not export '{remotePath}'.");

      // A new datastore of the host's datacenter, mounted on the host; datastore names are unique in a datacenter.
      internal ManagedObjectReference AddDatastore(HostSystem host, string name, string type, long capacityMB, long freeMB)
      {
         var dc = DatacenterOf(host);
         if (Named<Datastore>(dc, name) != null)
         {
            throw DuplicateName(name);
         }
         var datastore = AddEntity(new Datastore(null, Ref("Datastore", "datastore-" + NewId()))
         {
            Name = name,
            OverallStatus = ManagedEntityStatus.green,
            Summary = new DatastoreSummary { Type = type, Capacity = capacityMB << 20, FreeSpace = freeMB << 20, Uncommitted = 0 },
            Info = new DatastoreInfo { Timestamp = DateTime.UtcNow },
            Host = new[] { new DatastoreHostMount { Key = host.MoRef } },
         }, (Folder)Lookup(dc.DatastoreFolder));
         return datastore.MoRef;
      }

      // The datastore of this name in the host's datacenter if it is of the same export and not mounted on the host
      // yet, now mounted on it; null when the datacenter has no datastore of this name.
      internal ManagedObjectReference Mount(HostSystem host, string name, Export export)
      {
         var existing = Named<Datastore>(DatacenterOf(host), name);
         if (existing == null)
         {
            return null;
         }
         if (existing.Info.Export != export || existing.Host.Any(mount => mount.Key.Equals(host.MoRef)))
         {
            throw DuplicateName(name);
         }
         existing.Host = existing.Host.Append(new DatastoreHostMount { Key = host.MoRef }).ToArray();
         return existing.MoRef;
      }

      // The LUN of every host that reaches it holds the datastore, which these hosts mount.
      internal void ShareLun(string canonicalName, ManagedObjectReference datastore)
      {
         var view = (Datastore)Lookup(datastore);
         foreach (var storage in objects.Values.OfType<HostStorageSystem>())
         {
            foreach (var lun in storage.ScsiLun.Where(l => l.CanonicalName == canonicalName))
            {
               lun.Datastore = datastore;
               if (!view.Host.Any(mount => mount.Key.Equals(storage.host.MoRef)))
               {
                  view.Host = view.Host.Append(new DatastoreHostMount { Key = storage.host.MoRef }).ToArray();
               }
            }
         }
      }

      private void ReadNfsExports(XElement server)
      {
         nfsExports.AddRange(server.Elements("nfsExport").Select(e => new Export
         {
            Hosts = Names(e, "host"),
            Path = Text(e, "path"),
            CapacityMB = Bytes(e, "capacityGB") >> 20,
            FreeMB = Bytes(e, "freeGB") >> 20,
         }));
      }

      // <storageCapability nfs="3 4.1" vmfs="5 6" vmfsBlockSizesMB="1"/>, and <lun>s with their <path>s.
      private void ReadStorage(XElement h, HostSystem host, HostStorageSystem storage)
      {
         var capability = h.Element("storageCapability");
         host.Capability = new HostCapability
         {
            SupportedNfsVersion = Names(capability, "nfs"),
            SupportedVmfsMajorVersion = Names(capability, "vmfs").Select(int.Parse).ToArray(),
            SupportedVmfsBlockSizeMB = Names(capability, "vmfsBlockSizesMB").Select(int.Parse).ToArray(),
         };
         storage.ScsiLun = h.Elements("lun").Select(l => new HostScsiLun
         {
            CanonicalName = Text(l, "canonicalName"),
            CapacityMB = Bytes(l, "capacityGB") >> 20,
            Datastore = Text(l, "datastore") is string datastore ? Ref("Datastore", datastore) : null,
            Policy = new HostMultipathPolicy
            {
               Policy = Text(l, "policy") ?? "Fixed",
               Prefer = Text(l, "preferred"),
               CommandsToSwitchPath = Int(l, "commandsToSwitchPath"),
               BlocksToSwitchPath = Int(l, "blocksToSwitchPath"),
            },
            Path = l.Elements("path").Select(p => new HostMultipathPath { Name = Text(p, "name"), PathState = Text(p, "state") ?? "active" }).ToArray(),
         }).ToArray();
      }
   }
}
