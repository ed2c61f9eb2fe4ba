// Stands in for the platform's web-services client library and its management server: the virtual devices of a VM's
// configuration, their changes through ReconfigVM_Task, the configurations its snapshots keep, the ports of the
// distributed port groups, and the files on the datastores that back the disks.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using System.Xml.Linq;

namespace EvteTo.Vim
{
   public enum VirtualDeviceConfigSpecOperation { add, remove, edit }

   public enum VirtualDeviceConfigSpecFileOperation { create, destroy, replace }

   public partial class VirtualHardware
   {
      public VirtualDevice[] Device { get; set; } = new VirtualDevice[0];
   }

   // A device of a VM: its key is unique in the VM; a device on a controller names it by ControllerKey, at its UnitNumber.
   public partial class VirtualDevice : DynamicData
   {
      public int Key { get; set; }
      public ElementDescription DeviceInfo { get; set; }
      public VirtualDeviceBackingInfo Backing { get; set; }
      public VirtualDeviceConnectInfo Connectable { get; set; }
      public int? ControllerKey { get; set; }
      public int? UnitNumber { get; set; }
   }

   public partial class VirtualDeviceConnectInfo : DynamicData
   {
      public bool StartConnected { get; set; }
      public bool Connected { get; set; }
      public bool AllowGuestControl { get; set; }
   }

   public partial class VirtualDeviceBackingInfo : DynamicData
   {
   }

   // A file on a datastore, named "[datastore] folder/file".
   public partial class VirtualDeviceFileBackingInfo : VirtualDeviceBackingInfo
   {
      public string FileName { get; set; }
      public ManagedObjectReference Datastore { get; set; }
   }

   public partial class VirtualDiskFlatVer2BackingInfo : VirtualDeviceFileBackingInfo
   {
      public string DiskMode { get; set; }
   }

   public partial class VirtualCdromIsoBackingInfo : VirtualDeviceFileBackingInfo { }

   public partial class VirtualFloppyImageBackingInfo : VirtualDeviceFileBackingInfo { }

   public partial class VirtualEthernetCardNetworkBackingInfo : VirtualDeviceBackingInfo
   {
      public string DeviceName { get; set; }
      public ManagedObjectReference Network { get; set; }
   }

   public partial class VirtualEthernetCardDistributedVirtualPortBackingInfo : VirtualDeviceBackingInfo
   {
      public DistributedVirtualSwitchPortConnection Port { get; set; }
   }

   // A port of a distributed switch: a given port (PortKey), or any port of a port group.
   public partial class DistributedVirtualSwitchPortConnection : DynamicData
   {
      public string SwitchUuid { get; set; }
      public string PortgroupKey { get; set; }
      public string PortKey { get; set; }
   }

   public partial class VirtualController : VirtualDevice
   {
      public int BusNumber { get; set; }
   }

   public partial class VirtualPCIController : VirtualController { }

   public partial class VirtualIDEController : VirtualController { }

   public partial class VirtualSIOController : VirtualController { }

   public partial class VirtualSCSIController : VirtualController { }

   public partial class ParaVirtualSCSIController : VirtualSCSIController { }

   public partial class VirtualBusLogicController : VirtualSCSIController { }

   public partial class VirtualLsiLogicController : VirtualSCSIController { }

   public partial class VirtualLsiLogicSASController : VirtualSCSIController { }

   public partial class VirtualDisk : VirtualDevice
   {
      public long CapacityInKB { get; set; }
   }

   public partial class VirtualCdrom : VirtualDevice { }

   public partial class VirtualFloppy : VirtualDevice { }

   // Without a MacAddress the server generates one, unless AddressType is "manual"; a given MacAddress stays.
   public partial class VirtualEthernetCard : VirtualDevice
   {
      public string AddressType { get; set; }
      public string MacAddress { get; set; }
      public bool? WakeOnLanEnabled { get; set; }
   }

   public partial class VirtualE1000 : VirtualEthernetCard { }

   public partial class VirtualE1000e : VirtualEthernetCard { }

   public partial class VirtualPCNet32 : VirtualEthernetCard { }

   public partial class VirtualVmxnet : VirtualEthernetCard { }

   public partial class VirtualVmxnet2 : VirtualVmxnet { }

   public partial class VirtualVmxnet3 : VirtualVmxnet { }

   public partial class VirtualMachineConfigSpec : DynamicData
   {
      public VirtualDeviceConfigSpec[] DeviceChange { get; set; }
   }

   // An added device carries a key below 1 (the server gives it one); FileOperation destroy also deletes a removed
   // device's file.
   public partial class VirtualDeviceConfigSpec : DynamicData
   {
      public VirtualDeviceConfigSpecOperation? Operation { get; set; }
      public VirtualDeviceConfigSpecFileOperation? FileOperation { get; set; }
      public VirtualDevice Device { get; set; }
   }

   // A snapshot keeps the VM's configuration as it was when taken.
   public partial class VirtualMachineSnapshot : ViewBase
   {
      public VirtualMachineSnapshot(VimClient client, ManagedObjectReference moRef) : base(client, moRef)
      {
      }

      public VirtualMachineConfigInfo Config { get; set; }

      public ManagedObjectReference Vm { get; set; }
   }

   public partial class DistributedVirtualSwitch
   {
      public string Uuid { get; set; }
   }

   public partial class DistributedVirtualPortgroup
   {
      public string Key { get; set; }

      public string[] PortKeys { get; set; } = new string[0];

      public DVPortgroupConfigInfo Config { get; set; }
   }

   public partial class DVPortgroupConfigInfo : DynamicData
   {
      public ManagedObjectReference DistributedVirtualSwitch { get; set; }
   }

   public partial class VirtualMachine
   {
      public ManagedObjectReference ReconfigVM_Task(VirtualMachineConfigSpec spec) =>
         RunTask<VirtualMachine>(nameof(ReconfigVM_Task), vm => Client.Server.Reconfigure(vm, spec));
   }

   public partial class StandInServer
   {
      // The kinds of devices: the label and first key of each, and the kind of controller it goes on when the
      // change names none.
      private static readonly (Type Kind, string Label, int FirstKey, Type Controller)[] DeviceKinds =
      {
         (typeof(VirtualPCIController), "PCI controller", 100, null),
         (typeof(VirtualIDEController), "IDE", 200, null),
         (typeof(VirtualSIOController), "SIO controller", 400, null),
         (typeof(VirtualSCSIController), "SCSI controller", 1000, typeof(VirtualPCIController)),
         (typeof(VirtualDisk), "Hard disk", 2000, typeof(VirtualSCSIController)),
         (typeof(VirtualCdrom), "CD/DVD drive", 3000, typeof(VirtualIDEController)),
         (typeof(VirtualEthernetCard), "Network adapter", 4000, typeof(VirtualPCIController)),
         (typeof(VirtualFloppy), "Floppy drive", 8000, typeof(VirtualSIOController)),
      };

      // The files of each datastore: path in the datastore ("web01/web01.vmdk") and size in bytes.
      private readonly Dictionary<ManagedObjectReference, Dictionary<string, long>> datastoreFiles =
         new Dictionary<ManagedObjectReference, Dictionary<string, long>>();

      // The changes apply together: a fault leaves the VM and the files as they were.
      internal object Reconfigure(VirtualMachine vm, VirtualMachineConfigSpec spec)
      {
         var devices = vm.Config.Hardware.Device.ToList();
         var destroyed = new List<VirtualDeviceFileBackingInfo>();
         var created = new List<PlannedFile>();
         foreach (var change in spec.DeviceChange ?? new VirtualDeviceConfigSpec[0])
         {
            var device = (VirtualDevice)DynamicData.Copy(change.Device);
            int index = devices.FindIndex(d => d.Key == device.Key);
            if (change.Operation == VirtualDeviceConfigSpecOperation.add)
            {
               AddDevice(vm, devices, device);
               PlanDiskFile(vm, device, change.FileOperation, created);
               continue;
            }
            if (index < 0)
            {
               throw new VimFaultException("InvalidDeviceSpec", $"The device {device.Key} is not a device of '{vm.Name}'.");
            }
            if (change.Operation == VirtualDeviceConfigSpecOperation.remove)
            {
               devices.RemoveAt(index);
               if (change.FileOperation == VirtualDeviceConfigSpecFileOperation.destroy && device.Backing is VirtualDeviceFileBackingInfo file)
               {
                  FileOf(file);
                  destroyed.Add(file);
               }
            }
            else
            {
               Connect(vm, device);
               devices[index] = device;
            }
         }
         vm.Config.Hardware.Device = devices.ToArray();
         ApplySettings(vm, spec);
         CreateFiles(created);
         foreach (var file in destroyed)
         {
            var (datastore, path) = FileOf(file);
            datastore.Summary.FreeSpace += Files(datastore)[path];
            Files(datastore).Remove(path);
         }
         return null;
      }

      // A new device gets the next key and label of its kind, the first controller of the kind it needs and the first
      // free unit there (unit 7 of a SCSI controller is the controller's own).
      private void AddDevice(VirtualMachine vm, List<VirtualDevice> devices, VirtualDevice device)
      {
         var kind = DeviceKinds.First(k => k.Kind.IsInstanceOfType(device));
         var same = devices.Where(d => kind.Kind.IsInstanceOfType(d)).ToList();
         device.Key = same.Select(d => d.Key).DefaultIfEmpty(kind.FirstKey - 1).Max() + 1;
         if (device is VirtualController controller)
         {
            controller.BusNumber = Enumerable.Range(0, 8).First(bus => !same.Any(d => ((VirtualController)d).BusNumber == bus));
         }
         if (device.ControllerKey == null && kind.Controller != null)
         {
            device.ControllerKey = devices.FirstOrDefault(kind.Controller.IsInstanceOfType)?.Key
               ?? throw new VimFaultException("InvalidController", $"'{vm.Name}' has no controller for a new {kind.Label}.");
         }
         if (device.UnitNumber == null && device.ControllerKey != null)
         {
            bool scsi = devices.Any(d => d.Key == device.ControllerKey && d is VirtualSCSIController);
            device.UnitNumber = Enumerable.Range(0, 64).First(unit => !(scsi && unit == 7)
               && !devices.Any(d => d.ControllerKey == device.ControllerKey && d.UnitNumber == unit));
         }
         int number = device is VirtualController bus
            ? bus.BusNumber
            : same.Select(d => int.TryParse(d.DeviceInfo.Label.Substring(kind.Label.Length), out int n) ? n : 0).DefaultIfEmpty(0).Max() + 1;
         device.DeviceInfo = new ElementDescription { Label = kind.Label + " " + number };
         Connect(vm, device);
         devices.Add(device);
      }

      // A new address that the server generates.
      private string NewMacAddress()
      {
         int n = NewId();
         return $"00:50:56:{0x80 | ((n >> 16) & 0x3f):x2}:{(n >> 8) & 0xff:x2}:{n & 0xff:x2}";
      }

      // A device of a VM that is not running is not connected; an adapter gets a generated address unless it has a
      // manual one, and a distributed port is looked up for its port group.
      private void Connect(VirtualMachine vm, VirtualDevice device)
      {
         if (device.Connectable != null && vm.Runtime.PowerState != VirtualMachinePowerState.poweredOn)
         {
            device.Connectable.Connected = false;
         }
         if (!(device is VirtualEthernetCard card))
         {
            return;
         }
         if (card.AddressType != "manual" && card.MacAddress == null)
         {
            card.MacAddress = NewMacAddress();
         }
         if (card.Backing is VirtualEthernetCardDistributedVirtualPortBackingInfo distributed)
         {
            var port = distributed.Port;
            var portGroup = objects.Values.OfType<DistributedVirtualPortgroup>().FirstOrDefault(group =>
               ((DistributedVirtualSwitch)objects[group.Config.DistributedVirtualSwitch]).Uuid == port.SwitchUuid
               && (port.PortKey == null ? group.Key == port.PortgroupKey : group.PortKeys.Contains(port.PortKey)))
               ?? throw new VimFaultException("NotFound", $"The port '{port.PortKey ?? port.PortgroupKey}' of the distributed switch '{port.SwitchUuid}' does not exist.");
            port.PortgroupKey = portGroup.Key;
         }
      }

      private (Datastore Datastore, string Path) FileOf(VirtualDeviceFileBackingInfo file)
      {
         var (name, path) = DatastorePath(file.FileName);
         var datastore = file.Datastore != null && objects.TryGetValue(file.Datastore, out var found)
            ? (Datastore)found
            : objects.Values.OfType<Datastore>().FirstOrDefault(d => d.Name == name);
         if (datastore == null || !Files(datastore).ContainsKey(path))
         {
            throw new VimFaultException("FileNotFound", $"File {file.FileName} was not found.");
         }
         return (datastore, path);
      }

      // "[datastore] folder/file": the datastore's name and the path in it (both empty for another form).
      private static (string Datastore, string Path) DatastorePath(string path)
      {
         var match = Regex.Match(path ?? "", @"^\[(.*?)\]\s*(.*)$");
         return (match.Groups[1].Value, match.Groups[2].Value);
      }

      // The files of the datastore; a datastore made later starts with none.
      private Dictionary<string, long> Files(Datastore datastore)
      {
         if (!datastoreFiles.TryGetValue(datastore.MoRef, out var files))
         {
            datastoreFiles[datastore.MoRef] = files = new Dictionary<string, long>(StringComparer.OrdinalIgnoreCase);
         }
         return files;
      }

      // <file path="folder/name" sizeGB="..."/> inside a <datastore>.
      private void ReadFiles(Datastore datastore, XElement d) =>
         datastoreFiles[datastore.MoRef] = d.Elements("file").ToDictionary(f => Text(f, "path"), f => Bytes(f, "sizeGB"), StringComparer.OrdinalIgnoreCase);

      private void ReadNetwork(XElement n, Folder folder, Datacenter dc)
      {
         var network = AddEntity(new Network(null, Ref("Network", Text(n, "id"))) { Name = Text(n, "name") }, folder);
         links.Add(() => network.Host = HostIds(n, dc).ToArray());
      }

      // The port groups of a switch number their ports in turn, ports="..." each (8 when not given).
      private static void ReadPorts(DistributedVirtualSwitch dvs, XElement s, DistributedVirtualPortgroup[] portGroups)
      {
         dvs.Uuid = Text(s, "uuid") ?? dvs.MoRef.Value;
         int next = 0;
         foreach (var (portGroup, p) in portGroups.Zip(s.Elements("portGroup"), (group, element) => (group, element)))
         {
            int count = Int(p, "ports") ?? 8;
            portGroup.Key = portGroup.MoRef.Value;
            portGroup.Config = new DVPortgroupConfigInfo { DistributedVirtualSwitch = dvs.MoRef };
            portGroup.PortKeys = Enumerable.Range(next, count).Select(port => port.ToString()).ToArray();
            next += count;
         }
      }

      // The controllers every VM has, then the devices of the VM's elements, each made once those before it are added
      // (a disk goes on a SCSI controller read before it); the snapshots keep them.
      private void ReadDevices(VirtualMachine vm, XElement v, Datacenter dc)
      {
         var devices = new List<VirtualDevice>();
         foreach (var device in BuiltInDevices().Concat(v.Elements().Select(e => NewDevice(e, devices, dc)).Where(d => d != null)))
         {
            AddDevice(vm, devices, device);
         }
         vm.Config.Hardware.Device = devices.ToArray();
         foreach (var snapshot in v.Descendants("snapshot"))
         {
            AddSnapshot(vm, Ref("VirtualMachineSnapshot", Text(snapshot, "id")));
         }
      }

      // <scsiController type="..."/>, <disk file="[datastore] path" bus="..."/>, <nic type="..." mac="..." network="..."
      // startConnected="..." wakeOnLan="..."/>, <cdrom iso="[datastore] path"/>, <floppy image="[datastore] path"/>.
      private VirtualDevice NewDevice(XElement e, List<VirtualDevice> devices, Datacenter dc)
      {
         var connectable = new VirtualDeviceConnectInfo { StartConnected = Text(e, "startConnected") != "false", Connected = Text(e, "startConnected") != "false", AllowGuestControl = true };
         switch (e.Name.LocalName)
         {
            case "scsiController":
               return (VirtualDevice)Activator.CreateInstance(DeviceType(Text(e, "type") ?? nameof(ParaVirtualSCSIController)));
            case "disk":
               var file = FileOf(new VirtualDeviceFileBackingInfo { FileName = Text(e, "file") });
               return new VirtualDisk
               {
                  Backing = FileBacking(new VirtualDiskFlatVer2BackingInfo { DiskMode = "persistent" }, Text(e, "file")),
                  ControllerKey = devices.OfType<VirtualSCSIController>().FirstOrDefault(c => c.BusNumber == (int)Number(e, "bus"))?.Key,
                  CapacityInKB = Files(file.Datastore)[file.Path] / 1024,
               };
            case "cdrom":
               return new VirtualCdrom { Backing = Text(e, "iso") == null ? null : FileBacking(new VirtualCdromIsoBackingInfo(), Text(e, "iso")), Connectable = connectable };
            case "floppy":
               return new VirtualFloppy { Backing = Text(e, "image") == null ? null : FileBacking(new VirtualFloppyImageBackingInfo(), Text(e, "image")), Connectable = connectable };
            case "nic":
               var card = (VirtualEthernetCard)Activator.CreateInstance(DeviceType(Text(e, "type") ?? nameof(VirtualVmxnet3)));
               var network = Named<Network>(dc, Text(e, "network"));
               card.Backing = network is DistributedVirtualPortgroup portGroup
                  ? new VirtualEthernetCardDistributedVirtualPortBackingInfo { Port = new DistributedVirtualSwitchPortConnection { SwitchUuid = ((DistributedVirtualSwitch)objects[portGroup.Config.DistributedVirtualSwitch]).Uuid, PortgroupKey = portGroup.Key } }
                  : (VirtualDeviceBackingInfo)new VirtualEthernetCardNetworkBackingInfo { DeviceName = network.Name, Network = network.MoRef };
               card.AddressType = Text(e, "mac") == null ? "generated" : "assigned";
               card.MacAddress = Text(e, "mac");
               card.WakeOnLanEnabled = Text(e, "wakeOnLan") == "true";
               card.Connectable = connectable;
               return card;
            default:
               return null;
         }
      }

      private static VirtualDevice[] BuiltInDevices() =>
         new VirtualDevice[] { new VirtualPCIController(), new VirtualIDEController(), new VirtualIDEController(), new VirtualSIOController() };

      private T FileBacking<T>(T backing, string fileName) where T : VirtualDeviceFileBackingInfo
      {
         backing.FileName = fileName;
         backing.Datastore = FileOf(backing).Datastore.MoRef;
         return backing;
      }

      private static Type DeviceType(string name) => typeof(VirtualDevice).Assembly.GetType(typeof(VirtualDevice).Namespace + "." + name, true);

      internal void AddSnapshot(VirtualMachine vm, ManagedObjectReference snapshot) =>
         Add(new VirtualMachineSnapshot(null, snapshot) { Vm = vm.MoRef, Config = (VirtualMachineConfigInfo)DynamicData.Copy(vm.Config) });

      internal object RemoveSnapshots(VirtualMachine vm)
      {
         foreach (var snapshot in objects.Values.OfType<VirtualMachineSnapshot>().Where(s => s.Vm.Equals(vm.MoRef)).ToList())
         {
            objects.Remove(snapshot.MoRef);
         }
         return vm.Snapshot = null;
      }
   }
}
