/*
 * Creates and changes a host's standard virtual switches and port groups, sets their security
 * settings, and lists host network adapters and network objects. Each change builds a spec and
 * sends it through the host's network system inside Call. The object is then read back from fresh
 * network info, so callers get the state the server holds rather than their own arguments. Port
 * group updates always send a whole spec built from the current port group. The private lookups
 * throw a not-found error when a name is missing.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using EvteTo.VimAutomation.Sdk.Util10;
using EvteTo.VimAutomation.ViCore.Impl.V1.Host.Networking;
using EvteTo.VimAutomation.ViCore.Impl.V1.Host.Networking.Nic;
using EvteTo.VimAutomation.ViCore.Interop.V1;
using EvteTo.VimAutomation.ViCore.Interop.V1.Host.Networking;
using EvteTo.VimAutomation.ViCore.Interop.V1.Host.Networking.Nic;
using EvteTo.VimAutomation.ViCore.Interop.V1.Inventory;
using EvteTo.VimAutomation.ViCore.Interop.V1.Service;

namespace EvteTo.VimAutomation.ViCore.Impl.V1.Service
{
   /// <summary>
   /// Works through each host's network system: a change sends the switch's or port group's new spec, then the object
   /// is read again.
   /// </summary>
   internal class VirtualNetworkServiceImpl : VimServiceBase, VirtualNetworkService
   {
      public VirtualNetworkServiceImpl(VIAutomation client) : base(client)
      {
      }

      public VirtualSwitchInterop NewVirtualSwitch(VMHostInterop vmHost, string name, int? numPorts, string[] nic, int? mtu)
      {
         // A null numPorts or mtu stays unset in the spec; nic fills the bridge as given.
         var spec = new Vim.HostVirtualSwitchSpec { NumPorts = numPorts, Mtu = mtu, Bridge = nic };
         Call(() => NetworkSystem(vmHost).AddVirtualSwitch(name, spec));
         // Read back by name, so the result carries what the host applied.
         return Switch(vmHost, name);
      }

      public VirtualSwitchInterop SetVirtualSwitch(VirtualSwitchInterop virtualSwitch, int? numPorts, string[] nic, int? mtu)
      {
         var host = (VMHostInterop)virtualSwitch.VMHost;
         var spec = new Vim.HostVirtualSwitchSpec { NumPorts = numPorts, Mtu = mtu, Bridge = nic };
         // The switch is addressed by its current name; a rename is not possible here.
         Call(() => NetworkSystem(host).UpdateVirtualSwitch(virtualSwitch.Name, spec));
         return Switch(host, virtualSwitch.Name);
      }

      public VirtualPortGroupInterop NewVirtualPortGroup(VirtualSwitchInterop virtualSwitch, string name, int vLanId)
      {
         var host = (VMHostInterop)virtualSwitch.VMHost;
         // The port group goes on the given switch by that switch's name, with a security policy
         // none of whose three settings is set.
         var spec = new Vim.HostPortGroupSpec { Name = name, VlanId = vLanId, VswitchName = virtualSwitch.Name, Security = new Vim.HostNetworkSecurityPolicy() };
         Call(() => NetworkSystem(host).AddPortGroup(spec));
         return PortGroup(host, name);
      }

      public VirtualPortGroupInterop SetVirtualPortGroup(VirtualPortGroupInterop portGroup, string name, int? vLanId)
      {
         // Passing the current security keeps it as it is, because the update replaces the whole
         // spec.
         return UpdatePortGroup(portGroup, name, vLanId, current => current.Spec.Security);
      }

      public VirtualSwitchSecurityPolicyInterop GetSecurityPolicy(VirtualSwitchInterop virtualSwitch)
      {
         return new VirtualSwitchSecurityPolicyImpl(Switch((VMHostInterop)virtualSwitch.VMHost, virtualSwitch.Name));
      }

      public VirtualPortGroupSecurityPolicyInterop GetSecurityPolicy(VirtualPortGroupInterop portGroup)
      {
         return new VirtualPortGroupSecurityPolicyImpl(PortGroup(HostOf(portGroup), portGroup.Name));
      }

      public VirtualSwitchSecurityPolicyInterop SetVirtualSwitchSecurityPolicy(VirtualSwitchSecurityPolicyInterop policy,
         bool? allowPromiscuous, bool? forgedTransmits, bool? macChanges)
      {
         var virtualSwitch = (VirtualSwitchInterop)policy.VirtualSwitch;
         var host = (VMHostInterop)virtualSwitch.VMHost;
         // A fresh read of the switch's own security fills every value left null, so all three are
         // sent. For example, allowPromiscuous true with the other two null sends true plus the
         // switch's present forged-transmit and MAC-change settings.
         var current = Switch(host, virtualSwitch.Name).View.Spec.Security;
         var spec = new Vim.HostVirtualSwitchSpec
         {
            Security = new Vim.HostNetworkSecurityPolicy
            {
               AllowPromiscuous = allowPromiscuous ?? current.AllowPromiscuous,
               ForgedTransmits = forgedTransmits ?? current.ForgedTransmits,
               MacChanges = macChanges ?? current.MacChanges,
            },
         };
         Call(() => NetworkSystem(host).UpdateVirtualSwitch(virtualSwitch.Name, spec));
         return GetSecurityPolicy(virtualSwitch);
      }

      public VirtualPortGroupSecurityPolicyInterop SetVirtualPortgroupSecurityPolicy(VirtualPortGroupSecurityPolicyInterop policy,
         bool? allowPromiscuous, bool? forgedTransmits, bool? macChanges,
         bool? allowPromiscuousInherited, bool? forgedTransmitsInherited, bool? macChangesInherited)
      {
         // Name and VLAN are null, so both keep their current values; only the security is
         // rebuilt.
         var portGroup = UpdatePortGroup((VirtualPortGroupInterop)policy.VirtualPortGroup, null, null, current =>
         {
            var own = current.Spec.Security;
            // inForce is the port group's computed setting, used when a setting stops being
            // inherited and the group has none of its own.
            var inForce = current.ComputedSecurity;
            return new Vim.HostNetworkSecurityPolicy
            {
               AllowPromiscuous = Own(allowPromiscuous, allowPromiscuousInherited, own.AllowPromiscuous, inForce.AllowPromiscuous),
               ForgedTransmits = Own(forgedTransmits, forgedTransmitsInherited, own.ForgedTransmits, inForce.ForgedTransmits),
               MacChanges = Own(macChanges, macChangesInherited, own.MacChanges, inForce.MacChanges),
            };
         });
         return GetSecurityPolicy(portGroup);
      }

      public HostNicInterop[] GetVMHostNetworkAdapter(VMHostInterop vmHost, bool physical, bool console, bool vmKernel, string[] name, string[] id)
      {
         // Every physical and virtual adapter of the host counts as on the switch here, so only
         // kind, name and id filter.
         return Nics(vmHost, NetworkSystem(vmHost).NetworkInfo, physical, console, vmKernel, name, id, pnic => true, vnic => true).ToArray();
      }

      public IEnumerable<HostNicInterop> GetVMHostNetworkAdapter(VirtualSwitchBaseInterop virtualSwitch, IList<VirtualPortGroupBaseInterop> portGroup,
         IList<VMHostInterop> vmHost, bool physical, bool console, bool vmKernel, string[] name, string[] id)
      {
         // Null when no port groups are given, which both branches read as no port-group
         // restriction.
         var given = portGroup?.Select(pg => pg.Id).ToList();
         IEnumerable<VMHostInterop> switchHosts;
         Func<Vim.HostNetworkInfo, string, bool> uplink;
         Func<Vim.HostVirtualNic, bool> onSwitch;
         if (virtualSwitch is VirtualSwitchInterop standard)
         {
            switchHosts = new[] { (VMHostInterop)standard.VMHost };
            // A physical adapter belongs to a standard switch when the switch of that name lists
            // its device in the bridge.
            uplink = (info, pnic) => info.Vswitch.Any(s => s.Name == standard.Name && s.Spec.Bridge.Contains(pnic));
            // Only the host's port groups on this switch (and among those given) count; VMkernel
            // and console adapters are then matched by port group name.
            var portGroups = PortGroups(switchHosts.First()).Where(pg => pg.VirtualSwitch.Name == standard.Name && (given == null || given.Contains(pg.Id)));
            var names = new HashSet<string>(portGroups.Select(pg => pg.Name));
            onSwitch = vnic => names.Contains(vnic.Portgroup);
         }
         else
         {
            var dvs = (Vim.DistributedVirtualSwitch)GetView(virtualSwitch);
            // A distributed switch spans its member hosts, so adapters are gathered from each of
            // them.
            switchHosts = ToObjects<VMHostInterop>(dvs.Summary.HostMember);
            // Physical uplinks are found through the host's proxy switch that points at this
            // distributed switch.
            uplink = (info, pnic) => info.ProxySwitch.Any(p => p.DistributedSwitch.Equals(dvs.MoRef) && p.Pnic.Contains(pnic));
            var portGroups = dvs.Portgroup.Where(moRef => given == null || given.Contains(moRef.ToString())).ToList();
            // Virtual adapters match on their distributed port group reference; given ids are
            // compared with each reference's string form.
            onSwitch = vnic => portGroups.Contains(vnic.DistributedPortgroup);
         }
         // An empty vmHost list keeps every switch host; otherwise hosts are matched by Uid.
         // Network info is read once per host and used by both the uplink test and Nics.
         return switchHosts.Where(host => vmHost.IsEmpty() || vmHost.Any(h => h.Uid == host.Uid))
            .SelectMany(host =>
            {
               var info = NetworkSystem(host).NetworkInfo;
               return Nics(host, info, physical, console, vmKernel, name, id, pnic => uplink(info, pnic), onSwitch);
            })
            .ToList();
      }

      public IEnumerable<VIObjectInterop> GetHostNetworkObjects(string name)
      {
         var found = new List<VIObjectInterop>();
         // Every host in the inventory is scanned. Each host's port groups are attached to the
         // switch objects made for that same host, matched by switch name.
         foreach (var host in FindViews(typeof(Vim.HostSystem), null).Select(view => (VMHostInterop)ViewConverter.ToObject(Client, view)))
         {
            var info = NetworkSystem(host).NetworkInfo;
            var switches = info.Vswitch.Select(view => new VirtualSwitchImpl(host, view)).ToList();
            found.AddRange(switches);
            found.AddRange(info.Portgroup.Select(view => new VirtualPortGroupImpl(switches.First(s => s.Name == view.Spec.VswitchName), view)));
            found.AddRange(info.Pnic.Select(view => new PhysicalNicImpl(host, view)));
         }
         // Switches, port groups and physical adapters are filtered together by the one name.
         return Named(found, new[] { name });
      }

      /// <summary>
      /// The setting a port group takes as its own (null: its switch's).
      /// </summary>
      private static bool? Own(bool? value, bool? inherited, bool? own, bool? inForce)
      {
         // An explicit value wins. Otherwise, inherited true clears the setting so the switch's
         // applies. Inherited false pins the group's own value, or the value now in force if the
         // group has none. No inherited flag leaves the own value as it is. Example: value null,
         // inherited false, own null, inForce true gives true.
         return value ?? (inherited == true ? null : inherited == false ? own ?? inForce : own);
      }

      /// <summary>
      /// Sends the port group's whole spec: the name and VLAN given (null: as they are) and the security settings of its
      /// current state.
      /// </summary>
      private VirtualPortGroupImpl UpdatePortGroup(VirtualPortGroupInterop portGroup, string name, int? vLanId,
         Func<Vim.HostPortGroup, Vim.HostNetworkSecurityPolicy> security)
      {
         var host = HostOf(portGroup);
         // Looked up by its present name, which also keys the update below.
         var current = PortGroup(host, portGroup.Name).View;
         var spec = new Vim.HostPortGroupSpec
         {
            Name = name ?? current.Spec.Name,
            VlanId = vLanId ?? current.Spec.VlanId,
            VswitchName = current.Spec.VswitchName,
            Security = security(current),
         };
         Call(() => NetworkSystem(host).UpdatePortGroup(portGroup.Name, spec));
         // Read back under spec.Name, so a renamed group is found by its new name.
         return PortGroup(host, spec.Name);
      }

      private static VMHostInterop HostOf(VirtualPortGroupInterop portGroup)
      {
         // A port group's host is the host of its standard switch.
         return (VMHostInterop)((VirtualSwitchInterop)portGroup.VirtualSwitch).VMHost;
      }

      /// <summary>
      /// The host's network system as it is now.
      /// </summary>
      private Vim.HostNetworkSystem NetworkSystem(VMHostInterop host)
      {
         return HostManager<Vim.HostNetworkSystem>(host, manager => manager.NetworkSystem);
      }

      private VirtualSwitchImpl Switch(VMHostInterop host, string name)
      {
         // Exact name match; no switch of that name raises the not-found error.
         var view = NetworkSystem(host).NetworkInfo.Vswitch.FirstOrDefault(s => s.Name == name) ?? throw NotFound("VirtualSwitch", name);
         return new VirtualSwitchImpl(host, view);
      }

      private IEnumerable<VirtualPortGroupImpl> PortGroups(VMHostInterop host)
      {
         var info = NetworkSystem(host).NetworkInfo;
         // Each port group gets its own switch object, built from the switch its spec names in the
         // same network info snapshot.
         return info.Portgroup.Select(view => new VirtualPortGroupImpl(new VirtualSwitchImpl(host, info.Vswitch.First(s => s.Name == view.Spec.VswitchName)), view));
      }

      private VirtualPortGroupImpl PortGroup(VMHostInterop host, string name)
      {
         // Exact name match, first hit taken; none raises the not-found error.
         return PortGroups(host).FirstOrDefault(pg => pg.Name == name) ?? throw NotFound("VirtualPortGroup", name);
      }

      /// <summary>
      /// The host's adapters of the kinds asked for that are on the switch (physical: by device name), by name and id.
      /// </summary>
      private IEnumerable<HostNicInterop> Nics(VMHostInterop host, Vim.HostNetworkInfo info, bool physical, bool console, bool vmKernel,
         string[] name, string[] id, Func<string, bool> uplink, Func<Vim.HostVirtualNic, bool> onSwitch)
      {
         var nics = new List<HostNicInterop>();
         if (physical)
         {
            // Physical adapters are tested against the switch's uplinks by device name.
            nics.AddRange(info.Pnic.Where(pnic => uplink(pnic.Device)).Select(pnic => new PhysicalNicImpl(host, pnic)));
         }
         if (vmKernel)
         {
            // VMkernel and console adapters share the onSwitch test and carry their port group
            // name. The result lists physical, then VMkernel, then console adapters.
            nics.AddRange(info.Vnic.Where(onSwitch).Select(vnic => new HostVMKernelVirtualNicImpl(host, vnic, PortGroupName(vnic))));
         }
         if (console)
         {
            nics.AddRange(info.ConsoleVnic.Where(onSwitch).Select(vnic => new HostServiceConsoleVirtualNicImpl(host, vnic, PortGroupName(vnic))));
         }
         // The name filter runs first; an empty id list keeps every adapter.
         return Named(nics, name).Where(nic => id.IsEmpty() || id.Contains(nic.Id));
      }

      private string PortGroupName(Vim.HostVirtualNic vnic)
      {
         // A standard port group's name comes straight from the adapter. Otherwise the distributed
         // port group's view supplies it, and an adapter with neither gets null.
         return vnic.Portgroup ?? (vnic.DistributedPortgroup == null ? null : GetView(vnic.DistributedPortgroup).Name);
      }
   }
}
