/*
 * Wraps the devices in the configuration of a VM, template or snapshot as the module's hard disk,
 * CD, floppy, SCSI controller and network adapter objects. The base class builds the ids from the
 * parent's Id and the device key. It exposes the label as Name and the backing file path as
 * FileName, which the file-backed kinds pass on under their own property names. Each subclass
 * reads its extra values from the server's device object kept in Device.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using EvteTo.VimAutomation.Sdk.Types.V1;
using EvteTo.VimAutomation.ViCore.Interop.V1;
using EvteTo.VimAutomation.ViCore.Interop.V1.VirtualDevice;
using EvteTo.VimAutomation.ViCore.Interop.V1.VM;
using EvteTo.VimAutomation.ViCore.Types.V1.VirtualDevice;

namespace EvteTo.VimAutomation.ViCore.Impl.V1.VirtualDevice
{
   /// <summary>
   /// A device of a VM, template or snapshot as read from the parent's configuration. Its Id is the
   /// parent's Id and the device's key; its Uid puts the key under the parent's Id, keyed
   /// "VirtualMachine" for VMs and templates alike ("/VIServer=.../VirtualMachine=VirtualMachine-1/HardDisk=2000/").
   /// </summary>
   public abstract class VirtualDeviceImpl : VIObjectCoreImpl, VirtualDeviceInterop
   {
      /// <summary>
      /// For parent Id VirtualMachine-1 and key 2000, the Id is VirtualMachine-1/2000. The parent
      /// part of the Uid is keyed Snapshot for a snapshot parent and VirtualMachine for any other
      /// parent; the device key then goes under typeName.
      /// </summary>
      protected VirtualDeviceImpl(VIAutomation client, VIObjectInterop parent, Vim.VirtualDevice device, string typeName)
         : base(client, parent.Id + "/" + device.Key, typeName,
            DistinguishedName.AppendRdn(client.ConnectionId, parent is SnapshotInterop ? "Snapshot" : "VirtualMachine", parent.Id), device.Key.ToString())
      {
         Parent = parent;
         Device = device;
      }

      internal Vim.VirtualDevice Device { get; }

      public VIObject Parent { get; }

      public string Name
      {
         get { return Device.DeviceInfo.Label; }
      }

      public override string ToString()
      {
         return Name;
      }

      /// <summary>
      /// The path of the device's file on its datastore ("[datastore1] web01/web01.vmdk"), if any.
      /// </summary>
      protected string FileName
      {
         // This is null when the backing is not file-based, so the file path properties of the
         // subclasses are null then too.
         get { return (Device.Backing as Vim.VirtualDeviceFileBackingInfo)?.FileName; }
      }
   }

   public class HardDiskImpl : VirtualDeviceImpl, HardDiskInterop
   {
      public HardDiskImpl(VIAutomation client, VIObjectInterop parent, Vim.VirtualDisk device) : base(client, parent, device, "HardDisk")
      {
      }

      public string Filename
      {
         get { return FileName; }
      }

      public decimal CapacityGB
      {
         // Decimal division keeps fractions: 16777216 KB gives 16, and 1572864 KB gives 1.5.
         get { return ((Vim.VirtualDisk)Device).CapacityInKB / 1024m / 1024m; }
      }
   }

   public class CDDriveImpl : VirtualDeviceImpl, CDDriveInterop
   {
      public CDDriveImpl(VIAutomation client, VIObjectInterop parent, Vim.VirtualCdrom device) : base(client, parent, device, "CDDrive")
      {
      }

      public string IsoPath
      {
         get { return FileName; }
      }
   }

   public class FloppyDriveImpl : VirtualDeviceImpl, FloppyDriveInterop
   {
      public FloppyDriveImpl(VIAutomation client, VIObjectInterop parent, Vim.VirtualFloppy device) : base(client, parent, device, "FloppyDrive")
      {
      }

      public string FloppyImagePath
      {
         get { return FileName; }
      }
   }

   public class ScsiControllerImpl : VirtualDeviceImpl, ScsiControllerInterop
   {
      public ScsiControllerImpl(VIAutomation client, VIObjectInterop parent, Vim.VirtualSCSIController device) : base(client, parent, device, "ScsiController")
      {
      }

      public ScsiControllerType Type
      {
         // Every SCSIController and then every Controller is removed from the device class name,
         // and the rest is parsed case-sensitively as an enum name. A class
         // VirtualBusLogicController gives VirtualBusLogic; text that names no member gives
         // Unknown.
         get { return Enum.TryParse(Device.GetType().Name.Replace("SCSIController", "").Replace("Controller", ""), out ScsiControllerType type) ? type : ScsiControllerType.Unknown; }
      }

      public int BusNumber
      {
         get { return ((Vim.VirtualSCSIController)Device).BusNumber; }
      }
   }

   public class NetworkAdapterImpl : VirtualDeviceImpl, NetworkAdapterInterop
   {
      /// <summary>
      /// The server's kinds of adapters; Unknown makes a Flexible one.
      /// </summary>
      internal static readonly Dictionary<VirtualNetworkAdapterType, Type> CardTypes = new Dictionary<VirtualNetworkAdapterType, Type>
      {
         [VirtualNetworkAdapterType.e1000] = typeof(Vim.VirtualE1000),
         [VirtualNetworkAdapterType.e1000e] = typeof(Vim.VirtualE1000e),
         [VirtualNetworkAdapterType.Flexible] = typeof(Vim.VirtualPCNet32),
         [VirtualNetworkAdapterType.Vmxnet] = typeof(Vim.VirtualVmxnet),
         [VirtualNetworkAdapterType.EnhancedVmxnet] = typeof(Vim.VirtualVmxnet2),
         [VirtualNetworkAdapterType.Vmxnet3] = typeof(Vim.VirtualVmxnet3),
         [VirtualNetworkAdapterType.Unknown] = typeof(Vim.VirtualPCNet32),
      };

      public NetworkAdapterImpl(VIAutomation client, VIObjectInterop parent, Vim.VirtualEthernetCard device, string networkName)
         : base(client, parent, device, "NetworkAdapter")
      {
         NetworkName = networkName;
      }

      public string MacAddress
      {
         get { return Card.MacAddress; }
      }

      public string NetworkName { get; }

      public VirtualNetworkAdapterType Type
      {
         // Looks CardTypes up in reverse by the device's exact class. VirtualPCNet32 matches both
         // Flexible and Unknown, so the first entry the enumeration yields wins; a class with no
         // entry gives the enum's default value.
         get { return CardTypes.FirstOrDefault(cardType => cardType.Value == Device.GetType()).Key; }
      }

      public bool WakeOnLanEnabled
      {
         // A wake-on-LAN flag that the server left unset reads as false.
         get { return Card.WakeOnLanEnabled ?? false; }
      }

      public bool StartConnected
      {
         // Without connectable info, both StartConnected and Connected read as false.
         get { return Card.Connectable?.StartConnected ?? false; }
      }

      public bool Connected
      {
         get { return Card.Connectable?.Connected ?? false; }
      }

      private Vim.VirtualEthernetCard Card
      {
         get { return (Vim.VirtualEthernetCard)Device; }
      }
   }
}
