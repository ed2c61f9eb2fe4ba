// Stands in for the platform's web-services client library and management server: what New-VM, Wait-Task and
// Get-VMQuestion reach on the server. VMs are created in a folder, cloned (also from a template, with a guest
// customization spec, or as a linked clone of a snapshot) and registered from their file; a cluster keeps the
// high-availability and scheduling settings of its VMs; VMs wait on questions.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;

namespace EvteTo.Vim
{
   public partial class VirtualMachineRuntimeInfo
   {
      // The question the VM waits on, or null.
      public VirtualMachineQuestionInfo Question { get; set; }
   }

   public partial class VirtualMachineQuestionInfo : DynamicData
   {
      public string Id { get; set; }
      public string Text { get; set; }
      public ChoiceOption Choice { get; set; }
   }

   public partial class ChoiceOption : DynamicData
   {
      public ElementDescription[] ChoiceInfo { get; set; }
   }

   public partial class VirtualMachineConfigInfo
   {
      public string GuestId { get; set; }
      public string AlternateGuestName { get; set; }
      public string Annotation { get; set; }
      public VirtualMachineFileInfo Files { get; set; }
      public string SwapPlacement { get; set; }
      public string Version { get; set; }
   }

   public partial class GuestInfo
   {
      // The guest's host name, as its customization set it.
      public string HostName { get; set; }
   }

   public partial class VirtualMachineFileInfo : DynamicData
   {
      // "[datastore] folder/name.vmx"; for a new VM "[datastore]" alone lets the server name the folder.
      public string VmPathName { get; set; }
   }

   // A null setting is the server's default.
   public partial class VirtualMachineConfigSpec : DynamicData
   {
      public string Name { get; set; }
      public string GuestId { get; set; }
      public string AlternateGuestName { get; set; }
      public int? NumCPUs { get; set; }
      public long? MemoryMB { get; set; }
      public string Annotation { get; set; }
      public VirtualMachineFileInfo Files { get; set; }
      public string SwapPlacement { get; set; }
      public string Version { get; set; }
   }

   public partial class VirtualMachineCloneSpec : DynamicData
   {
      public VirtualMachineRelocateSpec Location { get; set; }
      public bool Template { get; set; }
      public CustomizationSpec Customization { get; set; }
      // The snapshot whose state is cloned; a linked clone's disks are children of its disks.
      public ManagedObjectReference Snapshot { get; set; }
      public VirtualMachineConfigSpec Config { get; set; }
   }

   public partial class VirtualMachineRelocateSpec : DynamicData
   {
      public ManagedObjectReference Pool { get; set; }
      public ManagedObjectReference Host { get; set; }
      public ManagedObjectReference Datastore { get; set; }
      // "createNewChildDiskBacking" for a linked clone.
      public string DiskMoveType { get; set; }
      public VirtualMachineRelocateSpecDiskLocator[] Disk { get; set; }
   }

   // Where a disk of the source goes (DiskId is its key), and in which format.
   public partial class VirtualMachineRelocateSpecDiskLocator : DynamicData
   {
      public int DiskId { get; set; }
      public ManagedObjectReference Datastore { get; set; }
      public VirtualDeviceBackingInfo DiskBackingInfo { get; set; }
   }

   // A thin disk takes space as it is written, an eagerly scrubbed one is zeroed when made; a linked clone's disk is a child
   // of its parent's.
   public partial class VirtualDiskFlatVer2BackingInfo
   {
      public bool? ThinProvisioned { get; set; }
      public bool? EagerlyScrub { get; set; }
      public VirtualDiskFlatVer2BackingInfo Parent { get; set; }
   }

   public partial class CustomizationSpecManager : ViewBase
   {
      public CustomizationSpecManager(VimClient client, ManagedObjectReference moRef) : base(client, moRef)
      {
      }

      public CustomizationSpecItem[] Items { get; set; } = new CustomizationSpecItem[0];

      public CustomizationSpecInfo[] Info => Items.Select(item => item.Info).ToArray();

      public CustomizationSpecItem GetCustomizationSpec(string name)
      {
         return (CustomizationSpecItem)DynamicData.Copy(Invoke<CustomizationSpecManager, CustomizationSpecItem>(manager => manager.Items.FirstOrDefault(item => item.Info.Name == name)
            ?? throw new VimFaultException("NotFound", $"The customization specification '{name}' was not found.")));
      }
   }

   public partial class CustomizationSpecItem : DynamicData
   {
      public CustomizationSpecInfo Info { get; set; }
      public CustomizationSpec Spec { get; set; }
   }

   public partial class CustomizationSpecInfo : DynamicData
   {
      public string Name { get; set; }
      // "Windows" or "Linux".
      public string Type { get; set; }
   }

   // The guest's host name (null: the VM's name) and domain.
   public partial class CustomizationSpec : DynamicData
   {
      public string HostName { get; set; }
      public string Domain { get; set; }
   }

   public partial class ServiceContent
   {
      public ManagedObjectReference CustomizationSpecManager { get; set; }
   }

   public partial class ClusterComputeResource
   {
      public ClusterConfigInfoEx ConfigurationEx { get; set; } = new ClusterConfigInfoEx();

      // Adds ("add") or replaces ("edit") the settings of VMs of the cluster.
      public ManagedObjectReference ReconfigureComputeResource_Task(ClusterConfigSpecEx spec, bool modify) =>
         RunTask<ClusterComputeResource>(nameof(ReconfigureComputeResource_Task), cluster =>
         {
            var config = cluster.ConfigurationEx;
            config.DasVmConfig = Client.Server.Update(cluster, config.DasVmConfig, spec.DasVmConfigSpec, s => s.Operation, s => s.Info, info => info.Key);
            config.DrsVmConfig = Client.Server.Update(cluster, config.DrsVmConfig, spec.DrsVmConfigSpec, s => s.Operation, s => s.Info, info => info.Key);
            return null;
         });
   }

   public partial class ClusterConfigInfoEx : DynamicData
   {
      public ClusterDasVmConfigInfo[] DasVmConfig { get; set; } = new ClusterDasVmConfigInfo[0];
      public ClusterDrsVmConfigInfo[] DrsVmConfig { get; set; } = new ClusterDrsVmConfigInfo[0];
   }

   public partial class ClusterConfigSpecEx : DynamicData
   {
      public ClusterDasVmConfigSpec[] DasVmConfigSpec { get; set; }
      public ClusterDrsVmConfigSpec[] DrsVmConfigSpec { get; set; }
   }

   public partial class ClusterDasVmConfigSpec : DynamicData
   {
      public string Operation { get; set; }
      public ClusterDasVmConfigInfo Info { get; set; }
   }

   public partial class ClusterDrsVmConfigSpec : DynamicData
   {
      public string Operation { get; set; }
      public ClusterDrsVmConfigInfo Info { get; set; }
   }

   public partial class ClusterDasVmConfigInfo : DynamicData
   {
      public ManagedObjectReference Key { get; set; }
      public ClusterDasVmSettings DasSettings { get; set; }
   }

   // "lowest" ... "highest", "disabled" or "clusterRestartPriority"; "powerOff", "none", "shutdown" or
   // "clusterIsolationResponse".
   public partial class ClusterDasVmSettings : DynamicData
   {
      public string RestartPriority { get; set; }
      public string IsolationResponse { get; set; }
   }

   // Behavior: "manual", "partiallyAutomated" or "fullyAutomated".
   public partial class ClusterDrsVmConfigInfo : DynamicData
   {
      public ManagedObjectReference Key { get; set; }
      public bool? Enabled { get; set; }
      public string Behavior { get; set; }
   }

   public partial class ServiceContent
   {
      public ManagedObjectReference StorageResourceManager { get; set; }
   }

   public partial class StoragePod
   {
      public PodStorageDrsEntry PodStorageDrsEntry { get; set; } = new PodStorageDrsEntry();
   }

   public partial class PodStorageDrsEntry : DynamicData
   {
      public StorageDrsConfigInfo StorageDrsConfig { get; set; } = new StorageDrsConfigInfo();
   }

   // The rules of a datastore cluster: VMs whose files stay on separate datastores, disks of a VM that do.
   public partial class StorageDrsConfigInfo : DynamicData
   {
      public ClusterAntiAffinityRuleSpec[] Rule { get; set; } = new ClusterAntiAffinityRuleSpec[0];
      public StorageDrsVmConfigInfo[] VmConfig { get; set; } = new StorageDrsVmConfigInfo[0];
   }

   public partial class ClusterAntiAffinityRuleSpec : DynamicData
   {
      public string Name { get; set; }
      public bool? Enabled { get; set; }
      public ManagedObjectReference[] Vm { get; set; }
   }

   public partial class StorageDrsVmConfigInfo : DynamicData
   {
      public ManagedObjectReference Vm { get; set; }
      public VirtualDiskAntiAffinityRuleSpec IntraVmAntiAffinity { get; set; }
   }

   public partial class VirtualDiskAntiAffinityRuleSpec : DynamicData
   {
      public string Name { get; set; }
      public bool? Enabled { get; set; }
      public int[] DiskId { get; set; }
   }

   // Rules to add, and settings of VMs to add or replace.
   public partial class StorageDrsConfigSpec : DynamicData
   {
      public ClusterAntiAffinityRuleSpec[] Rule { get; set; }
      public StorageDrsVmConfigInfo[] VmConfig { get; set; }
   }

   public partial class StorageResourceManager : ViewBase
   {
      public StorageResourceManager(VimClient client, ManagedObjectReference moRef) : base(client, moRef)
      {
      }

      // The VMs of the rules and settings must have files on the datastore cluster.
      public ManagedObjectReference ConfigureStorageDrsForPod_Task(ManagedObjectReference pod, StorageDrsConfigSpec spec, bool modify) =>
         Client.LoggedIn().RunTask(pod, nameof(ConfigureStorageDrsForPod_Task), target => Client.Server.ConfigurePod((StoragePod)target, spec));
   }

   public partial class Folder
   {
      public ManagedObjectReference CreateVM_Task(VirtualMachineConfigSpec config, ManagedObjectReference pool, ManagedObjectReference host) =>
         RunTask<Folder>(nameof(CreateVM_Task), folder => Client.Server.CreateVm(folder, config, pool, host).MoRef);
   }

   public partial class Folder
   {
      public ManagedObjectReference RegisterVM_Task(string path, string name, bool asTemplate, ManagedObjectReference pool, ManagedObjectReference host) =>
         RunTask<Folder>(nameof(RegisterVM_Task), folder => Client.Server.RegisterVm(folder, path, name, asTemplate, pool, host).MoRef);
   }

   public partial class VirtualMachine
   {
      public ManagedObjectReference CloneVM_Task(ManagedObjectReference folder, string name, VirtualMachineCloneSpec spec) =>
         RunTask<VirtualMachine>(nameof(CloneVM_Task), vm => Client.Server.CloneVm(vm, folder, name, spec).MoRef);
   }

   public partial class StandInServer
   {
      private readonly ManagedObjectReference customizationSpecManager = new ManagedObjectReference("CustomizationSpecManager", "CustomizationSpecManager");

      // The managers that new VMs need: the storage resource manager, and the customization specifications of the
      // <customizationSpec name="..." type="Windows|Linux" hostName="..." domain="..."/> elements of a <server>
      // (without hostName the guest takes the VM's name).
      private void AddProvisioningManagers(XElement server)
      {
         Add(new StorageResourceManager(null, storageResourceManager));
         Add(new CustomizationSpecManager(null, customizationSpecManager)
         {
            Items = server.Elements("customizationSpec").Select(s => new CustomizationSpecItem
            {
               Info = new CustomizationSpecInfo { Name = Text(s, "name"), Type = Text(s, "type") },
               Spec = new CustomizationSpec { HostName = Text(s, "hostName"), Domain = Text(s, "domain") },
            }).ToArray(),
         });
      }

      private readonly ManagedObjectReference storageResourceManager = new ManagedObjectReference("StorageResourceManager", "StorageResourceManager");

      internal object ConfigurePod(StoragePod pod, StorageDrsConfigSpec spec)
      {
         var datastores = Descendants(pod.MoRef).ToList();
         var vms = (spec.Rule ?? new ClusterAntiAffinityRuleSpec[0]).SelectMany(rule => rule.Vm).Concat((spec.VmConfig ?? new StorageDrsVmConfigInfo[0]).Select(c => c.Vm));
         foreach (var vm in vms.Select(Lookup).Cast<VirtualMachine>().Where(vm => !vm.Datastore.Any(datastores.Contains)))
         {
            throw new VimFaultException("InvalidArgument", $"The virtual machine '{vm.Name}' has no files on the datastore cluster '{pod.Name}'.");
         }
         var config = pod.PodStorageDrsEntry.StorageDrsConfig;
         config.Rule = config.Rule.Concat(spec.Rule ?? new ClusterAntiAffinityRuleSpec[0]).ToArray();
         var vmConfig = spec.VmConfig ?? new StorageDrsVmConfigInfo[0];
         config.VmConfig = config.VmConfig.Where(c => !vmConfig.Any(n => n.Vm.Equals(c.Vm))).Concat(vmConfig).ToArray();
         return null;
      }

      // <question id="..." text="..." choices="label|label|..."/> inside a <vm>.
      private static VirtualMachineQuestionInfo Question(XElement q) =>
         q == null ? null : new VirtualMachineQuestionInfo
         {
            Id = Text(q, "id"),
            Text = Text(q, "text"),
            Choice = new ChoiceOption
            {
               ChoiceInfo = Text(q, "choices").Split('|').Select(label => new ElementDescription { Label = label, Summary = label }).ToArray(),
            },
         };

      // The contents of the VM files that no VM has registered, by "[datastore] folder/name.vmx".
      private readonly Dictionary<string, VirtualMachine> vmFiles = new Dictionary<string, VirtualMachine>();

      // A new powered-off VM in the folder and pool, on the host, with its files in a folder of its name on the datastore of
      // config.Files; its settings and devices are those of the config, after the controllers every VM has.
      internal VirtualMachine CreateVm(Folder folder, VirtualMachineConfigSpec config, ManagedObjectReference pool, ManagedObjectReference host)
      {
         var place = Place(folder, config.Name, pool, host, Datastore(config.Files?.VmPathName));
         var vm = new VirtualMachine(null, Ref("VirtualMachine", "vm-" + NewId()))
         {
            Name = config.Name,
            OverallStatus = ManagedEntityStatus.green,
            ConfigStatus = ManagedEntityStatus.green,
            GuestHeartbeatStatus = ManagedEntityStatus.gray,
            Config = new VirtualMachineConfigInfo
            {
               Uuid = Guid.NewGuid().ToString(),
               SwapPlacement = "inherit",
               Version = "vmx-19",
               Files = new VirtualMachineFileInfo { VmPathName = VmxPath(place.Datastore, config.Name) },
               Hardware = new VirtualHardware { NumCPU = 1, NumCoresPerSocket = 1, MemoryMB = 256 },
            },
            Guest = new GuestInfo { ToolsVersionStatus2 = "guestToolsNotInstalled", ToolsRunningStatus = "guestToolsNotRunning" },
            Runtime = new VirtualMachineRuntimeInfo { PowerState = VirtualMachinePowerState.poweredOff, ToolsInstallerMounted = false },
         };
         ApplySettings(vm, new VirtualMachineConfigSpec { GuestId = "otherGuest" });
         var devices = new List<VirtualDevice>();
         foreach (var device in BuiltInDevices())
         {
            AddDevice(vm, devices, device);
         }
         vm.Config.Hardware.Device = devices.ToArray();
         Reconfigure(vm, config);
         return AddVm(vm, place);
      }

      // A powered-off copy of the VM (or template) under the new name, of the state of the spec's snapshot if given: in the
      // folder, on the relocate spec's pool, host and datastore (else the source's), its guest customized by the spec's
      // customization. Its adapters get new addresses, but for manual ones. Each disk gets a file of its own in the new
      // VM's folder (on the datastore and in the format of its locator): a copy of the source's, or for a linked clone an
      // empty child of the snapshot's disk.
      internal VirtualMachine CloneVm(VirtualMachine source, ManagedObjectReference folder, string name, VirtualMachineCloneSpec spec)
      {
         var location = spec.Location ?? new VirtualMachineRelocateSpec();
         bool linked = location.DiskMoveType == "createNewChildDiskBacking";
         var snapshot = spec.Snapshot == null ? null : objects.TryGetValue(spec.Snapshot, out var found) ? found as VirtualMachineSnapshot : null;
         if ((spec.Snapshot != null || linked) && snapshot?.Vm.Equals(source.MoRef) != true)
         {
            throw new VimFaultException("InvalidArgument", $"A linked clone needs a snapshot of '{source.Name}' to start from.");
         }
         var sourcePool = objects.Values.OfType<ResourcePool>().First(p => p.Vm.Contains(source.MoRef)).MoRef;
         var place = Place((Folder)Lookup(folder), name, location.Pool ?? sourcePool, location.Host ?? (location.Pool == null ? source.Runtime.Host : null),
            (Datastore)Lookup(location.Datastore ?? source.Datastore.First()));
         var vm = (VirtualMachine)DynamicData.Copy(source);
         vm.MoRef = Ref("VirtualMachine", "vm-" + NewId());
         vm.Config = (VirtualMachineConfigInfo)DynamicData.Copy(snapshot?.Config ?? source.Config);
         foreach (var card in vm.Config.Hardware.Device.OfType<VirtualEthernetCard>().Where(card => card.AddressType != "manual"))
         {
            card.MacAddress = NewMacAddress();
         }
         vm.Name = name;
         vm.Config.Uuid = Guid.NewGuid().ToString();
         vm.Config.Template = spec.Template;
         vm.Config.Files = new VirtualMachineFileInfo { VmPathName = VmxPath(place.Datastore, name) };
         vm.RecentTask = new ManagedObjectReference[0];
         vm.Snapshot = null;
         vm.Runtime = new VirtualMachineRuntimeInfo { PowerState = VirtualMachinePowerState.poweredOff, ToolsInstallerMounted = false };
         vm.Guest.ToolsRunningStatus = "guestToolsNotRunning";
         vm.GuestHeartbeatStatus = ManagedEntityStatus.gray;
         ApplySettings(vm, spec.Config ?? new VirtualMachineConfigSpec());
         if (spec.Customization != null)
         {
            string hostName = spec.Customization.HostName ?? name;
            vm.Guest.HostName = spec.Customization.Domain == null ? hostName : hostName + "." + spec.Customization.Domain;
         }
         var planned = new List<PlannedFile>();
         foreach (var disk in vm.Config.Hardware.Device.OfType<VirtualDisk>())
         {
            var backing = (VirtualDiskFlatVer2BackingInfo)disk.Backing;
            var file = FileOf(backing);
            var locator = location.Disk?.FirstOrDefault(l => l.DiskId == disk.Key);
            var format = locator?.DiskBackingInfo as VirtualDiskFlatVer2BackingInfo;
            disk.Backing = NewFile(new VirtualDiskFlatVer2BackingInfo
            {
               DiskMode = backing.DiskMode,
               ThinProvisioned = format?.ThinProvisioned ?? backing.ThinProvisioned,
               EagerlyScrub = format?.EagerlyScrub ?? backing.EagerlyScrub,
               Parent = linked ? backing : null,
            }, locator?.Datastore == null ? place.Datastore : (Datastore)Lookup(locator.Datastore), name, linked ? 0 : Files(file.Datastore)[file.Path], planned);
         }
         CreateFiles(planned);
         return AddVm(vm, place);
      }

      // The VM that a file on a datastore describes, which no VM has registered, under the name (else its own).
      internal VirtualMachine RegisterVm(Folder folder, string path, string name, bool asTemplate, ManagedObjectReference pool, ManagedObjectReference host)
      {
         var file = FileOf(new VirtualDeviceFileBackingInfo { FileName = path });
         string vmx = $"[{file.Datastore.Name}] {file.Path}";
         if (objects.Values.OfType<VirtualMachine>().Any(other => other.Config.Files?.VmPathName == vmx))
         {
            throw new VimFaultException("AlreadyExists", $"The virtual machine of '{vmx}' is already registered.");
         }
         if (!vmFiles.TryGetValue(vmx, out var described))
         {
            throw new VimFaultException("InvalidArgument", $"'{vmx}' is not the file of a virtual machine.");
         }
         var vm = (VirtualMachine)DynamicData.Copy(described);
         vm.MoRef = Ref("VirtualMachine", "vm-" + NewId());
         vm.Name = name ?? described.Name;
         vm.Config.Template = asTemplate;
         return AddVm(vm, Place(folder, vm.Name, pool, host, file.Datastore));
      }

      // <vmFile path="[datastore] folder/name.vmx" .../> in a datacenter: the file of a VM that no VM has registered, the VM's
      // attributes and devices as those of a <vm>.
      private void ReadVmFile(XElement v, Datacenter dc)
      {
         var vm = NewVm(v);
         vm.Config.Files = new VirtualMachineFileInfo { VmPathName = Text(v, "path") };
         links.Add(() =>
         {
            ReadDevices(vm, v, dc);
            Files(Datastore(Text(v, "path")))[DatastorePath(Text(v, "path")).Path] = 0;
            vmFiles[Text(v, "path")] = vm;
         });
      }

      // The settings a config gives (null: unchanged); the guest's full name follows its id.
      private static void ApplySettings(VirtualMachine vm, VirtualMachineConfigSpec spec)
      {
         var config = vm.Config;
         config.GuestId = spec.GuestId ?? config.GuestId;
         config.AlternateGuestName = spec.AlternateGuestName ?? config.AlternateGuestName;
         if (spec.GuestId != null || spec.AlternateGuestName != null)
         {
            config.GuestFullName = config.AlternateGuestName ?? config.GuestId;
         }
         config.Hardware.NumCPU = spec.NumCPUs ?? config.Hardware.NumCPU;
         config.Hardware.MemoryMB = (int?)spec.MemoryMB ?? config.Hardware.MemoryMB;
         config.Annotation = spec.Annotation ?? config.Annotation;
         config.SwapPlacement = spec.SwapPlacement ?? config.SwapPlacement;
         config.Version = spec.Version ?? config.Version;
      }

      // "[name] ..." of a datastore among all.
      private Datastore Datastore(string path)
      {
         string name = DatastorePath(path).Datastore;
         return objects.Values.OfType<Datastore>().FirstOrDefault(d => d.Name == name)
            ?? throw new VimFaultException("InvalidDatastorePath", $"Invalid datastore path '{path}'.");
      }

      // The file of a new VM of the name on the datastore, which must not be there already.
      private string VmxPath(Datastore datastore, string name)
      {
         if (Files(datastore).ContainsKey($"{name}/{name}.vmx"))
         {
            throw new VimFaultException("FileAlreadyExists", $"The file [{datastore.Name}] {name}/{name}.vmx already exists.");
         }
         return $"[{datastore.Name}] {name}/{name}.vmx";
      }

      private sealed class PlannedFile
      {
         internal Datastore Datastore;
         internal string Path;
         internal long Size;
      }

      // An added disk: with FileOperation create a new file of its capacity on the datastore its backing names ("[datastore]"),
      // else its existing file, whose size is its capacity.
      private void PlanDiskFile(VirtualMachine vm, VirtualDevice device, VirtualDeviceConfigSpecFileOperation? operation, List<PlannedFile> planned)
      {
         if (!(device is VirtualDisk disk) || !(disk.Backing is VirtualDiskFlatVer2BackingInfo backing))
         {
            return;
         }
         if (operation == VirtualDeviceConfigSpecFileOperation.create)
         {
            NewFile(backing, Datastore(backing.FileName), vm.Name, disk.CapacityInKB * 1024, planned);
            return;
         }
         var file = FileOf(backing);
         backing.Datastore = file.Datastore.MoRef;
         disk.CapacityInKB = Files(file.Datastore)[file.Path] / 1024;
      }

      // The backing with a new disk file in the VM's folder on the datastore; a thin one takes no space yet.
      private VirtualDiskFlatVer2BackingInfo NewFile(VirtualDiskFlatVer2BackingInfo backing, Datastore datastore, string vmName, long size,
         List<PlannedFile> planned)
      {
         size = backing.ThinProvisioned == true ? 0 : size;
         var onDatastore = planned.Where(f => f.Datastore == datastore).ToList();
         if (onDatastore.Sum(f => f.Size) + size > datastore.Summary.FreeSpace)
         {
            throw new VimFaultException("NoDiskSpace", $"The datastore '{datastore.Name}' has not enough free space.");
         }
         string path = Enumerable.Range(0, int.MaxValue).Select(n => $"{vmName}/{vmName}{(n == 0 ? "" : "_" + n)}.vmdk")
            .First(p => !Files(datastore).ContainsKey(p) && !onDatastore.Any(f => f.Path == p));
         planned.Add(new PlannedFile { Datastore = datastore, Path = path, Size = size });
         backing.FileName = $"[{datastore.Name}] {path}";
         backing.Datastore = datastore.MoRef;
         return backing;
      }

      private void CreateFiles(IEnumerable<PlannedFile> planned)
      {
         foreach (var file in planned)
         {
            Files(file.Datastore)[file.Path] = file.Size;
            file.Datastore.Summary.FreeSpace -= file.Size;
         }
      }

      private sealed class Placement
      {
         internal Folder Folder;
         internal ResourcePool Pool;
         internal HostSystem Host;
         internal Datastore Datastore;
      }

      // Where a new VM of the name goes: the name is free in the folder, the host belongs to the pool's compute resource
      // (the first connected host outside maintenance mode when none is given), and mounts the datastore.
      private Placement Place(Folder folder, string name, ManagedObjectReference pool, ManagedObjectReference host, Datastore datastore)
      {
         if (folder.ChildEntity.Any(child => ((ManagedEntity)objects[child]).Name == name))
         {
            throw DuplicateName(name);
         }
         var resourcePool = Lookup(pool) as ResourcePool ?? throw new VimFaultException("InvalidArgument", $"'{pool}' is not a resource pool.");
         var resource = (ComputeResource)Ancestor(resourcePool, e => e is ComputeResource);
         var hostSystem = host == null
            ? resource.Host.Select(h => (HostSystem)objects[h]).FirstOrDefault(Usable) ?? throw new VimFaultException("NoHost", $"No host of '{resource.Name}' can run the virtual machine.")
            : (HostSystem)Lookup(host);
         if (!resource.Host.Contains(hostSystem.MoRef))
         {
            throw new VimFaultException("InvalidArgument", $"The host '{hostSystem.Name}' is not part of '{resource.Name}'.");
         }
         if (!Usable(hostSystem))
         {
            throw new VimFaultException("InvalidState", $"The host '{hostSystem.Name}' cannot run virtual machines in its current state.");
         }
         if (!datastore.Host.Any(mount => mount.Key.Equals(hostSystem.MoRef)))
         {
            throw new VimFaultException("InvalidDatastore", $"The datastore '{datastore.Name}' is not accessible from the host '{hostSystem.Name}'.");
         }
         return new Placement { Folder = folder, Pool = resourcePool, Host = hostSystem, Datastore = datastore };
      }

      private static bool Usable(HostSystem host) => host.Runtime.ConnectionState == HostSystemConnectionState.connected && !host.Runtime.InMaintenanceMode;

      // The VM's file on its datastore, and the VM in the inventory; it uses the datastores of its file and disks.
      private VirtualMachine AddVm(VirtualMachine vm, Placement place)
      {
         vm.Runtime.Host = place.Host.MoRef;
         Files(place.Datastore)[DatastorePath(vm.Config.Files.VmPathName).Path] = 0;
         vm.Datastore = new[] { place.Datastore.MoRef }.Concat(vm.Config.Hardware.Device.Select(d => (d.Backing as VirtualDiskFlatVer2BackingInfo)?.Datastore))
            .Where(d => d != null).Distinct().ToArray();
         AddEntity(vm, place.Folder);
         place.Pool.Vm = place.Pool.Vm.Append(vm.MoRef).ToArray();
         return vm;
      }

      // Settings of the cluster's VMs, keyed by VM: "add" a VM's entry, "edit" (replace) it.
      internal TInfo[] Update<TSpec, TInfo>(ClusterComputeResource cluster, TInfo[] infos, TSpec[] specs, Func<TSpec, string> operation,
         Func<TSpec, TInfo> info, Func<TInfo, ManagedObjectReference> key)
      {
         var vms = Descendants(cluster.MoRef).ToList();
         foreach (var spec in specs ?? new TSpec[0])
         {
            var vm = key(info(spec));
            bool exists = infos.Any(i => key(i).Equals(vm));
            if (!vms.Contains(vm) || exists != (operation(spec) == "edit"))
            {
               throw new VimFaultException("InvalidArgument", $"Cannot {operation(spec)} the settings of '{vm}' in the cluster '{cluster.Name}'.");
            }
            infos = infos.Where(i => !key(i).Equals(vm)).Append(info(spec)).ToArray();
         }
         return infos;
      }
   }
}
