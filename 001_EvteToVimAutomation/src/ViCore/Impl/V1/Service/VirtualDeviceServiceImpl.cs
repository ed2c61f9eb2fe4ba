/*
 * Reads the devices of a VM or snapshot from its configuration and turns each handed-out kind into
 * a module object, naming an adapter's network along the way. Changes go through Reconfigure, one
 * ReconfigVM_Task per VM. Removals are grouped per VM by VmOf, and adapters are added or edited as
 * whole cards whose backing comes from NetworkBacking, PortGroupBacking or DistributedBacking.
 * Adds and edits hand the task a deferred read, NetworkAdapterOf, that looks the adapter up again
 * once the server has applied the change.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using EvteTo.VimAutomation.Sdk.Interop.V1;
using EvteTo.VimAutomation.Sdk.Types.V1;
using EvteTo.VimAutomation.Sdk.Types.V1.ErrorHandling.VimException;
using EvteTo.VimAutomation.Sdk.Util10;
using EvteTo.VimAutomation.Sdk.Util10.ErrorHandling;
using EvteTo.VimAutomation.ViCore.Cmdlets.Resources;
using EvteTo.VimAutomation.ViCore.Impl.V1.Task;
using EvteTo.VimAutomation.ViCore.Impl.V1.VirtualDevice;
using EvteTo.VimAutomation.ViCore.Interop.V1;
using EvteTo.VimAutomation.ViCore.Interop.V1.Host.Networking;
using EvteTo.VimAutomation.ViCore.Interop.V1.Inventory;
using EvteTo.VimAutomation.ViCore.Interop.V1.Service;
using EvteTo.VimAutomation.ViCore.Interop.V1.Task;
using EvteTo.VimAutomation.ViCore.Interop.V1.VM;
using EvteTo.VimAutomation.ViCore.Interop.V1.VirtualDevice;
using EvteTo.VimAutomation.ViCore.Types.V1.ErrorHandling;
using EvteTo.VimAutomation.ViCore.Types.V1.VirtualDevice;
using Matcher = EvteTo.VimAutomation.Sdk.Util10Ps.CommonUtil;
using MoRef = EvteTo.Vim.ManagedObjectReference;
using Operation = EvteTo.Vim.VirtualDeviceConfigSpecOperation;

namespace EvteTo.VimAutomation.ViCore.Impl.V1.Service
{
   /// <summary>
   /// The devices are read from the configuration of their VM or snapshot; changes reconfigure the
   /// VM (ReconfigVM_Task), which the server applies all together or not at all.
   /// </summary>
   internal class VirtualDeviceServiceImpl : VimServiceBase, VirtualDeviceService
   {
      public VirtualDeviceServiceImpl(VIAutomation client) : base(client)
      {
      }

      public IEnumerable<T> GetVirtualDevice<T>(IEnumerable<string> parentIds, string[] id, string[] name, ErrorCallback errorCallback = null)
         where T : class, VirtualDeviceInterop
      {
         // Null when no ids are given, which turns the id filter off; otherwise the patterns,
         // wildcards included, are matched against both a device's Id and its Uid.
         var ids = id == null ? null : Matcher.CreateMatcher(id);
         // Distinct keeps a parent that is listed twice from yielding its devices twice.
         foreach (var parentId in parentIds.Distinct())
         {
            List<T> devices;
            // The list is built here and yielded below because C# allows no yield return inside a
            // try block that has a catch clause.
            try
            {
               devices = DevicesOf(parentId).OfType<T>().ToList();
            }
            catch (VimException e)
            {
               // A using over null is allowed, so the scope exists only when a callback is given
               // and collects the error; without one the error service handles it as usual. The
               // continue moves on, so one unreadable parent does not stop the others.
               using (errorCallback == null ? null : new ErrorCallbackScope(errorCallback))
               {
                  CoreServiceFactory.CoreService.ErrorService.ProcessError(e);
               }
               continue;
            }
            foreach (var device in Named(devices, name).Where(d => ids == null || Matcher.MatchAny(ids, d.Id) || Matcher.MatchAny(ids, d.Uid)))
            {
               yield return device;
            }
         }
      }

      public IEnumerable<HardDiskInterop> GetVirtualHardDisk(IEnumerable<string> parentIds)
      {
         return GetVirtualDevice<HardDiskInterop>(parentIds, null, null);
      }

      public IEnumerable<ScsiControllerInterop> GetScsiController(IEnumerable<string> parentIds, string[] id, IEnumerable<HardDiskInterop> hardDisk,
         ErrorCallback errorCallback, string[] name)
      {
         var disks = hardDisk?.Cast<VirtualDeviceImpl>().ToList() ?? new List<VirtualDeviceImpl>();
         return GetVirtualDevice<ScsiControllerInterop>(parentIds, id, name, errorCallback).Where(controller =>
         {
            // A controller passes when none of the given disks is on its parent, or when one of
            // them is attached to it. For example, with a disk of VM A whose ControllerKey is
            // 1000, A's controller of key 1000 passes and its controller of key 1001 does not,
            // while every controller of VM B passes.
            var onParent = disks.Where(disk => disk.Parent.Uid == controller.Parent.Uid).ToList();
            return onParent.Count == 0 || onParent.Any(disk => disk.Device.ControllerKey == ((VirtualDeviceImpl)controller).Device.Key);
         });
      }

      public IEnumerable<TaskInterop> RemoveVirtualDevice(VirtualDeviceInterop[] devices, bool runAsync)
      {
         // With no file operation the devices leave the configuration and their files stay.
         return Remove(devices, null);
      }

      public IEnumerable<TaskInterop> RemoveVirtualDevice(HardDiskInterop[] hardDisks, bool deletePermanently, bool runAsync)
      {
         // Destroy also deletes the disks' files; otherwise they stay as with the other overload.
         return Remove(hardDisks, deletePermanently ? Vim.VirtualDeviceConfigSpecFileOperation.destroy : (Vim.VirtualDeviceConfigSpecFileOperation?)null);
      }

      public TaskInterop NewVirtualNetworkAdapter(VirtualMachineInterop vm, string macAddress, DistributedSwitchInterop distributedSwitch,
         string networkName, string portKey, bool startConnected, bool wakeOnLan, VirtualNetworkAdapterType type, bool runAsync)
      {
         var view = (Vim.VirtualMachine)GetView(vm);
         // A distributed port is used only when both the switch and a port key are given;
         // otherwise the network is looked up by name in the VM's datacenter.
         var backing = distributedSwitch != null && portKey != null
            ? DistributedBacking(ViewConverter.ToMoRef(distributedSwitch.Id), null, portKey)
            : NetworkBacking(view, networkName);
         return AddNetworkAdapter(view, backing, macAddress, startConnected, wakeOnLan, type);
      }

      public TaskInterop NewVirtualNetworkAdapter(VirtualMachineInterop vm, string macAddress, VirtualPortGroupBaseInterop portGroup,
         bool startConnected, bool wakeOnLan, VirtualNetworkAdapterType type, bool runAsync)
      {
         var view = (Vim.VirtualMachine)GetView(vm);
         return AddNetworkAdapter(view, PortGroupBacking(view, portGroup), macAddress, startConnected, wakeOnLan, type);
      }

      public TaskInterop SetVirtualNetworkAdapter(NetworkAdapterInterop networkAdapter, string macAddress, DistributedSwitchInterop distributedSwitch,
         string networkName, string portKey, bool? startConnected, bool? connected, bool? wakeOnLan, VirtualNetworkAdapterType? type, bool runAsync)
      {
         return EditNetworkAdapter(networkAdapter, type, (vm, card) =>
         {
            // A network name wins over a switch and port key when both are given. Arguments left
            // null keep the values copied from the current card.
            if (networkName != null)
            {
               card.Backing = NetworkBacking(vm, networkName);
            }
            else if (distributedSwitch != null && portKey != null)
            {
               card.Backing = DistributedBacking(ViewConverter.ToMoRef(distributedSwitch.Id), null, portKey);
            }
            if (macAddress != null)
            {
               card.AddressType = "manual";
               card.MacAddress = macAddress;
            }
            card.WakeOnLanEnabled = wakeOnLan ?? card.WakeOnLanEnabled;
            card.Connectable.StartConnected = startConnected ?? card.Connectable.StartConnected;
            card.Connectable.Connected = connected ?? card.Connectable.Connected;
         });
      }

      public TaskInterop SetVirtualNetworkAdapter(NetworkAdapterInterop networkAdapter, VirtualPortGroupBaseInterop portGroup)
      {
         return EditNetworkAdapter(networkAdapter, null, (vm, card) => card.Backing = PortGroupBacking(vm, portGroup));
      }

      /// <summary>
      /// The devices the module hands out (not the PCI, IDE and SIO controllers) of the VM, template
      /// or snapshot.
      /// </summary>
      private IEnumerable<VirtualDeviceInterop> DevicesOf(string parentId)
      {
         // The parent id's RDN value is taken as the reference, so a plain reference string works
         // too (see NetworkAdapterOf).
         var moRef = ViewConverter.ToMoRef(DistinguishedName.GetRdnValue(parentId));
         var view = GetView<Vim.ViewBase>(moRef);
         var parent = ViewConverter.ToObject(Client, view);
         var config = view is Vim.VirtualMachineSnapshot snapshot ? snapshot.Config : ((Vim.VirtualMachine)view).Config;
         // ToDevice gives null for kinds that are not handed out, and those are dropped here.
         return config.Hardware.Device.Select(device => ToDevice(parent, device)).Where(device => device != null).ToList();
      }

      private VirtualDeviceInterop ToDevice(VIObjectInterop parent, Vim.VirtualDevice device)
      {
         switch (device)
         {
            case Vim.VirtualDisk disk:
               return new HardDiskImpl(Client, parent, disk);
            case Vim.VirtualCdrom cdrom:
               return new CDDriveImpl(Client, parent, cdrom);
            case Vim.VirtualFloppy floppy:
               return new FloppyDriveImpl(Client, parent, floppy);
            case Vim.VirtualSCSIController controller:
               return new ScsiControllerImpl(Client, parent, controller);
            case Vim.VirtualEthernetCard card:
               return new NetworkAdapterImpl(Client, parent, card, NetworkName(card));
            default:
               return null;
         }
      }

      private string NetworkName(Vim.VirtualEthernetCard card)
      {
         switch (card.Backing)
         {
            case Vim.VirtualEthernetCardNetworkBackingInfo network:
               return network.DeviceName;
            case Vim.VirtualEthernetCardDistributedVirtualPortBackingInfo distributed:
               // Each distributed adapter lists every distributed port group to find the one whose
               // key matches its port. The name is null when none matches.
               return FindViews(typeof(Vim.DistributedVirtualPortgroup), null).Cast<Vim.DistributedVirtualPortgroup>()
                  .FirstOrDefault(portGroup => portGroup.Key == distributed.Port.PortgroupKey)?.Name;
            default:
               return null;
         }
      }

      private List<TaskInterop> Remove(IEnumerable<VirtualDeviceInterop> devices, Vim.VirtualDeviceConfigSpecFileOperation? fileOperation)
      {
         // GroupBy reads every key before it yields the first group, so a snapshot's device
         // anywhere in the list throws in VmOf before any VM is reconfigured. Each VM then gets
         // one task that carries all of its removals.
         return devices.GroupBy(VmOf)
            .Select(parent => Reconfigure(parent.Key, parent.Select(device => new Vim.VirtualDeviceConfigSpec
            {
               Operation = Operation.remove,
               FileOperation = fileOperation,
               Device = ((VirtualDeviceImpl)device).Device,
            })))
            .ToList();
      }

      /// <summary>
      /// The VM whose device it is; the devices of a snapshot cannot be changed.
      /// </summary>
      private static MoRef VmOf(VirtualDeviceInterop device)
      {
         if (device.Parent is SnapshotInterop)
         {
            throw new VimException("Core_VirtualDeviceService_SnapshotDevice", ErrorCategory.InvalidOperation,
               string.Format(Strings.Core_VirtualDeviceService_SnapshotDevice, device.Name, device.Parent.Name), targetObject: device);
         }
         return ViewConverter.ToMoRef(device.Parent.Id);
      }

      private TaskInterop Reconfigure(MoRef vm, IEnumerable<Vim.VirtualDeviceConfigSpec> changes, Func<object> result = null)
      {
         var spec = new Vim.VirtualMachineConfigSpec { DeviceChange = changes.ToArray() };
         // Call turns server faults into the module's errors; the result function runs only once
         // the task has succeeded.
         return new TaskImpl(Client, Call(() => new Vim.VirtualMachine(Client.VimClient, vm).ReconfigVM_Task(spec)), result);
      }

      /// <summary>
      /// The task's result is the adapter the VM did not have before.
      /// </summary>
      private TaskInterop AddNetworkAdapter(Vim.VirtualMachine vm, Vim.VirtualDeviceBackingInfo backing, string macAddress,
         bool startConnected, bool wakeOnLan, VirtualNetworkAdapterType type)
      {
         var card = NewCard(backing, macAddress, startConnected, wakeOnLan, type);
         // The keys before the add let the new adapter be told apart afterwards. With keys 1 and 2
         // before, the adapter whose key is neither of them is the new one.
         var before = vm.Config.Hardware.Device.Select(device => device.Key).ToList();
         return Reconfigure(vm.MoRef, new[] { new Vim.VirtualDeviceConfigSpec { Operation = Operation.add, Device = card } },
            NetworkAdapterOf(vm.MoRef, nic => !before.Contains(nic.Device.Key)));
      }

      /// <summary>
      /// Reads, once the task succeeded, the VM's adapter that matches.
      /// </summary>
      private Func<object> NetworkAdapterOf(MoRef vm, Func<NetworkAdapterImpl, bool> match)
      {
         // First throws when no adapter of the VM matches.
         return () => GetVirtualDevice<NetworkAdapterImpl>(new[] { vm.ToString() }, null, null).First(match);
      }

      /// <summary>
      /// A new adapter of the type on the backing, with the address (else a generated one).
      /// </summary>
      internal static Vim.VirtualEthernetCard NewCard(Vim.VirtualDeviceBackingInfo backing, string macAddress, bool startConnected, bool wakeOnLan,
         VirtualNetworkAdapterType type)
      {
         var card = (Vim.VirtualEthernetCard)Activator.CreateInstance(NetworkAdapterImpl.CardTypes[type]);
         // A negative key marks a device that is new to the server, which gives it a key of its
         // own.
         card.Key = -1;
         card.Backing = backing;
         card.AddressType = macAddress == null ? "generated" : "manual";
         card.MacAddress = macAddress;
         card.WakeOnLanEnabled = wakeOnLan;
         // Connected starts out equal to StartConnected.
         card.Connectable = new Vim.VirtualDeviceConnectInfo { StartConnected = startConnected, Connected = startConnected, AllowGuestControl = true };
         return card;
      }

      /// <summary>
      /// An edit carries the whole adapter: a copy of the one read (of the new type, if any) with the
      /// changes made. The task's result is the adapter as changed.
      /// </summary>
      private TaskInterop EditNetworkAdapter(NetworkAdapterInterop networkAdapter, VirtualNetworkAdapterType? type,
         Action<Vim.VirtualMachine, Vim.VirtualEthernetCard> change)
      {
         var old = (Vim.VirtualEthernetCard)((VirtualDeviceImpl)networkAdapter).Device;
         // CopyOf goes by the properties of VirtualEthernetCard, so a change of type carries over
         // only what all card classes share. The copy holds the same Connectable object as the
         // device that was read, which is why Connectable is copied into a new object before any
         // change is made.
         var card = CopyOf(old, (Vim.VirtualEthernetCard)Activator.CreateInstance(type == null ? old.GetType() : NetworkAdapterImpl.CardTypes[type.Value]));
         card.Connectable = CopyOf(old.Connectable, new Vim.VirtualDeviceConnectInfo());
         // VmOf rejects an adapter of a snapshot before the change is applied.
         var vm = VmOf(networkAdapter);
         change((Vim.VirtualMachine)GetView(vm), card);
         return Reconfigure(vm, new[] { new Vim.VirtualDeviceConfigSpec { Operation = Operation.edit, Device = card } },
            NetworkAdapterOf(vm, nic => nic.Device.Key == old.Key));
      }

      private static T CopyOf<T>(T from, T to)
      {
         foreach (var property in typeof(T).GetProperties())
         {
            // The copy is shallow: reference values are shared between the two objects, not
            // duplicated.
            property.SetValue(to, property.GetValue(from));
         }
         return to;
      }

      /// <summary>
      /// A standard port group is reached as the network of its name.
      /// </summary>
      private Vim.VirtualDeviceBackingInfo PortGroupBacking(Vim.VirtualMachine vm, VirtualPortGroupBaseInterop portGroup)
      {
         return PortGroupBacking(vm.MoRef, vm.Name, portGroup);
      }

      /// <summary>
      /// The backing of the port group in the datacenter of the entity, for the VM of the name.
      /// </summary>
      internal Vim.VirtualDeviceBackingInfo PortGroupBacking(MoRef entity, string vmName, VirtualPortGroupBaseInterop portGroup)
      {
         // A distributed port group is reached through its own view; a standard one is found by
         // its name in the entity's datacenter.
         return portGroup is DistributedPortGroupInterop ? Backing((Vim.Network)GetView(portGroup)) : NetworkBacking(entity, vmName, portGroup.Name);
      }

      private Vim.VirtualDeviceBackingInfo NetworkBacking(Vim.VirtualMachine vm, string networkName)
      {
         return NetworkBacking(vm.MoRef, vm.Name, networkName);
      }

      internal Vim.VirtualDeviceBackingInfo NetworkBacking(MoRef entity, string vmName, string networkName)
      {
         // The nearest Datacenter above the entity scopes the lookup; First throws when the entity
         // has none.
         var datacenter = Ancestors(entity).First(parent => parent.Type == "Datacenter");
         // The first network of that name is taken, whether standard or a distributed port group;
         // Backing handles both.
         var network = FindViews(typeof(Vim.Network), datacenter).FirstOrDefault(n => n.Name == networkName)
            ?? throw new InvalidArgument("Core_VirtualDeviceService_NetworkNotFound", ErrorCategory.InvalidArgument,
               string.Format(Strings.Core_VirtualDeviceService_NetworkNotFound, networkName, vmName), targetObject: networkName);
         return Backing((Vim.Network)network);
      }

      private Vim.VirtualDeviceBackingInfo Backing(Vim.Network network)
      {
         // A distributed port group is reached through its switch and group key with no port key;
         // a standard network is reached by name and reference.
         return network is Vim.DistributedVirtualPortgroup portGroup
            ? DistributedBacking(portGroup.Config.DistributedVirtualSwitch, portGroup.Key, null)
            : new Vim.VirtualEthernetCardNetworkBackingInfo { DeviceName = network.Name, Network = network.MoRef };
      }

      /// <summary>
      /// A port of the switch: the given one, or any of the port group.
      /// </summary>
      private Vim.VirtualDeviceBackingInfo DistributedBacking(MoRef distributedSwitch, string portGroupKey, string portKey)
      {
         // The switch's view supplies its Uuid. A null port key leaves the port to the group, and
         // a null group key with a port key names that port directly.
         return new Vim.VirtualEthernetCardDistributedVirtualPortBackingInfo
         {
            Port = new Vim.DistributedVirtualSwitchPortConnection
            {
               SwitchUuid = ((Vim.DistributedVirtualSwitch)GetView(distributedSwitch)).Uuid,
               PortgroupKey = portGroupKey,
               PortKey = portKey,
            },
         };
      }
   }
}
