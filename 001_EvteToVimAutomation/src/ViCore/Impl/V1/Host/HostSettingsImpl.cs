/*
 * Holds settings and parts of a host as read from the server: its services, PCI devices, hardware
 * summary, host profiles and the automatic-start policy of each VM. Each object copies its values
 * from the view when built and keeps the ids it needs to act later. Services, devices, hardware
 * and start policies set their Uid under the host's or the VM's Uid. The start policy merges a
 * VM's own entry with the host's defaults, marking each setting that came from the defaults.
 */
using System;
using EvteTo.VimAutomation.ViCore.Interop.V1;
using EvteTo.VimAutomation.ViCore.Interop.V1.Host;
using EvteTo.VimAutomation.ViCore.Interop.V1.Host.VMStartPolicy;
using EvteTo.VimAutomation.ViCore.Interop.V1.Inventory;
using EvteTo.VimAutomation.ViCore.Types.V1.Host;
using EvteTo.VimAutomation.ViCore.Types.V1.Host.Profile;
using EvteTo.VimAutomation.ViCore.Types.V1.Host.VMStartPolicy;
using MoRef = EvteTo.Vim.ManagedObjectReference;

namespace EvteTo.VimAutomation.ViCore.Impl.V1.Host
{
   public class HostServiceImpl : VIObjectCoreImpl, HostServiceInterop
   {
      /// <summary>
      /// The service key is the Id, and the Uid falls under the host, so the same key on two hosts
      /// gives two different Uids.
      /// </summary>
      internal HostServiceImpl(VIAutomation client, string hostUid, MoRef serviceSystem, Vim.HostService service)
         : base(client, service.Key, "HostService", hostUid)
      {
         HostUid = hostUid;
         ServiceSystem = serviceSystem;
         Key = service.Key;
         Label = service.Label;
         Running = service.Running;
         Required = service.Required;
      }

      internal string HostUid { get; }

      internal MoRef ServiceSystem { get; }

      public string Key { get; }

      public string Label { get; }

      public bool Running { get; }

      public bool Required { get; }
   }

   public class VMHostPciDeviceImpl : VIObjectCoreImpl, VMHostPciDevice, VIObjectInterop
   {
      internal VMHostPciDeviceImpl(VIAutomation client, VMHostInterop host, Vim.HostPciDevice device)
         : base(client, device.Id, "VMHostPciDevice", host.Uid)
      {
         Name = device.DeviceName;
         // Takes the second-lowest byte of the class id: 0x0200 shifts to 0x02, and the mask keeps
         // only those 8 bits.
         DeviceClass = (PciDeviceClass)((device.ClassId >> 8) & 0xff);
         VendorName = device.VendorName;
      }

      public string Name { get; }

      public PciDeviceClass DeviceClass { get; }

      public string VendorName { get; }
   }

   /// <summary>
   /// Its Id and Name are the host's.
   /// </summary>
   public class VMHostHardwareImpl : VIObjectCoreImpl, VMHostHardware
   {
      /// <summary>
      /// Shares the host's Id and Name, and its Uid sits under the host's.
      /// </summary>
      internal VMHostHardwareImpl(VIAutomation client, VMHostInterop host, Vim.HostSystem view)
         : base(client, host.Id, "VMHostHardware", host.Uid)
      {
         Name = host.Name;
         Manufacturer = view.Summary.Hardware.Vendor;
         Model = view.Summary.Hardware.Model;
         SerialNumber = view.Hardware.SystemInfo.SerialNumber;
         BiosVersion = view.Hardware.BiosInfo.BiosVersion;
         CpuModel = view.Summary.Hardware.CpuModel;
         CpuCount = view.Summary.Hardware.NumCpuPkgs;
         CpuCoreCountTotal = view.Summary.Hardware.NumCpuCores;
      }

      public string Name { get; }

      public string Manufacturer { get; }

      public string Model { get; }

      public string SerialNumber { get; }

      public string BiosVersion { get; }

      public string CpuModel { get; }

      public int CpuCount { get; }

      public int CpuCoreCountTotal { get; }
   }

   public class VMHostProfileImpl : VIObjectCoreImpl, VMHostProfile, VIObjectInterop
   {
      internal VMHostProfileImpl(VIAutomation client, Vim.HostProfile profile) : base(client, profile.MoRef.ToString(), "VMHostProfile")
      {
         Name = profile.Name;
         Description = profile.Description;
         // Null when the profile has no reference host.
         ReferenceHostId = profile.ReferenceHost?.ToString();
      }

      public string Name { get; }

      public string Description { get; }

      public string ReferenceHostId { get; }
   }

   /// <summary>
   /// The VM's own settings of the host's automatic start (Info) over the host's defaults.
   /// </summary>
   public class VMStartPolicyImpl : VIObjectCoreImpl, VMStartPolicyInterop
   {
      /// <summary>
      /// The value that marks a VM's setting as left to the host's defaults.
      /// </summary>
      internal const string SystemDefault = "systemDefault";

      internal VMStartPolicyImpl(VIAutomation client, VirtualMachineInterop vm, MoRef manager, Vim.AutoStartDefaults defaults, Vim.AutoStartPowerInfo info)
         : base(client, vm.Id, "VMStartPolicy", vm.Uid)
      {
         VM = vm;
         Manager = manager;
         Info = info;
         // Enum.Parse is case-sensitive and throws on a value that VmStartAction does not name.
         StartAction = Enum.Parse<VmStartAction>(info.StartAction);
         // An order of zero or less means no place in the order, which is shown as null.
         StartOrder = info.StartOrder > 0 ? info.StartOrder : (int?)null;
         // A negative delay means the host's delay applies: -1 gives defaults.StartDelay and sets
         // the inherit flag.
         InheritStartDelayFromHost = info.StartDelay < 0;
         StartDelay = InheritStartDelayFromHost ? defaults.StartDelay : info.StartDelay;
         InheritStopActionFromHost = info.StopAction == SystemDefault;
         // The host's default stop action is parsed when the VM's own is "systemDefault";
         // otherwise the VM's own text is parsed.
         StopAction = Enum.Parse<VmStopAction>(InheritStopActionFromHost ? defaults.StopAction : info.StopAction);
         InheritStopDelayFromHost = info.StopDelay < 0;
         StopDelay = InheritStopDelayFromHost ? defaults.StopDelay : info.StopDelay;
         InheritWaitForHeartbeatFromHost = info.WaitForHeartbeat == SystemDefault;
         // Only "yes" gives true for a VM's own setting, so any other value that is not
         // "systemDefault" gives false.
         WaitForHeartBeat = InheritWaitForHeartbeatFromHost ? defaults.WaitForHeartbeat : info.WaitForHeartbeat == "yes";
      }

      internal VirtualMachineInterop VM { get; }

      internal MoRef Manager { get; }

      internal Vim.AutoStartPowerInfo Info { get; }

      public string VMId
      {
         get { return VM.Id; }
      }

      public VmStartAction StartAction { get; }

      public int? StartOrder { get; }

      public int StartDelay { get; }

      public bool InheritStartDelayFromHost { get; }

      public VmStopAction StopAction { get; }

      public bool InheritStopActionFromHost { get; }

      public int StopDelay { get; }

      public bool InheritStopDelayFromHost { get; }

      public bool WaitForHeartBeat { get; }

      public bool InheritWaitForHeartbeatFromHost { get; }
   }
}
