// Stands in for the platform's web-services client library and its server: a host's network system (physical,
// VMkernel and console NICs, standard switches and their port groups with their security policies, the uplinks of
// distributed switches), what it does on its calls, and the networks of a datacenter that its port groups join.
using System;
using System.Linq;
using System.Xml.Linq;

namespace EvteTo.Vim
{
   public partial class HostSystem
   {
      public HostConfigManager ConfigManager { get; set; }

      // The server's own object, for the checks of the host's managers.
      internal void AssertConnected()
      {
         if (Runtime.ConnectionState != HostSystemConnectionState.connected)
         {
            throw new VimFaultException("HostNotConnected", $"The host '{Name}' is not connected.");
         }
      }
   }

   // The host's managers.
   public partial class HostConfigManager : DynamicData
   {
      public ManagedObjectReference NetworkSystem { get; set; }
      public ManagedObjectReference StorageSystem { get; set; }
      public ManagedObjectReference DatastoreSystem { get; set; }
   }

   // A manager of a host (its network, storage or datastore system, its services, date and time, options or the start of
   // its VMs). A change runs on the server's own object, which knows its host and server, and needs the host connected.
   public abstract partial class HostManager : ViewBase
   {
      internal HostSystem host;
      internal StandInServer server;

      protected HostManager(VimClient client, ManagedObjectReference moRef) : base(client, moRef)
      {
      }

      protected void Change<T>(Action<T> work) where T : HostManager => Change<T, object>(manager =>
      {
         work(manager);
         return null;
      });

      protected TResult Change<T, TResult>(Func<T, TResult> work) where T : HostManager => Invoke<T, TResult>(manager =>
      {
         manager.host.AssertConnected();
         return work(manager);
      });
   }

   // A switch's spec replaces what it gives of the switch's settings; a port group's spec replaces the port group's.
   public partial class HostNetworkSystem : HostManager
   {
      public HostNetworkSystem(VimClient client, ManagedObjectReference moRef) : base(client, moRef)
      {
      }

      public HostNetworkInfo NetworkInfo { get; set; } = new HostNetworkInfo();

      // A new switch has 128 ports and an MTU of 1500 unless its spec says otherwise, and rejects promiscuous mode.
      public void AddVirtualSwitch(string vswitchName, HostVirtualSwitchSpec spec) => Change<HostNetworkSystem>(system =>
      {
         if (system.NetworkInfo.Vswitch.Any(s => s.Name == vswitchName))
         {
            throw new VimFaultException("AlreadyExists", $"A virtual switch named '{vswitchName}' already exists on host '{system.host.Name}'.");
         }
         var added = new HostVirtualSwitch { Name = vswitchName, Spec = new HostVirtualSwitchSpec { NumPorts = 128, Mtu = 1500, Bridge = new string[0], Security = SwitchSecurity(null) } };
         system.Apply(added, spec);
         system.NetworkInfo.Vswitch = system.NetworkInfo.Vswitch.Append(added).ToArray();
      });

      public void UpdateVirtualSwitch(string vswitchName, HostVirtualSwitchSpec spec) => Change<HostNetworkSystem>(system => system.Apply(system.Switch(vswitchName), spec));

      public void AddPortGroup(HostPortGroupSpec portgrp) => Change<HostNetworkSystem>(system =>
      {
         system.AssertFree(portgrp.Name);
         var added = new HostPortGroup();
         system.Apply(added, portgrp);
         system.NetworkInfo.Portgroup = system.NetworkInfo.Portgroup.Append(added).ToArray();
         system.server.JoinNetwork(system.host, portgrp.Name);
      });

      // A port group stays on its switch; a new name moves the host to the network of that name.
      public void UpdatePortGroup(string pgName, HostPortGroupSpec portgrp) => Change<HostNetworkSystem>(system =>
      {
         var portGroup = system.PortGroup(pgName);
         if (portgrp.VswitchName != portGroup.Spec.VswitchName)
         {
            throw new VimFaultException("InvalidArgument", $"The port group '{pgName}' cannot move to another switch.");
         }
         if (portgrp.Name != pgName)
         {
            system.AssertFree(portgrp.Name);
         }
         system.Apply(portGroup, portgrp);
         if (portgrp.Name != pgName)
         {
            system.server.LeaveNetwork(system.host, pgName);
            system.server.JoinNetwork(system.host, portgrp.Name);
            foreach (var nic in system.NetworkInfo.Vnic.Concat(system.NetworkInfo.ConsoleVnic).Where(n => n.Portgroup == pgName))
            {
               nic.Portgroup = portgrp.Name;
            }
         }
      });

      // A switch's security settings: what it does not give rejects promiscuous mode and accepts MAC changes and forged
      // transmits.
      internal static HostNetworkSecurityPolicy SwitchSecurity(HostNetworkSecurityPolicy given) => new HostNetworkSecurityPolicy
      {
         AllowPromiscuous = given?.AllowPromiscuous ?? false,
         MacChanges = given?.MacChanges ?? true,
         ForgedTransmits = given?.ForgedTransmits ?? true,
      };

      private HostVirtualSwitch Switch(string name) => NetworkInfo.Vswitch.FirstOrDefault(s => s.Name == name)
         ?? throw new VimFaultException("NotFound", $"The host '{host.Name}' has no virtual switch named '{name}'.");

      private HostPortGroup PortGroup(string name) => NetworkInfo.Portgroup.FirstOrDefault(p => p.Spec.Name == name)
         ?? throw new VimFaultException("NotFound", $"The host '{host.Name}' has no port group named '{name}'.");

      private void AssertFree(string portGroupName)
      {
         if (NetworkInfo.Portgroup.Any(p => p.Spec.Name == portGroupName))
         {
            throw new VimFaultException("AlreadyExists", $"A port group named '{portGroupName}' already exists on host '{host.Name}'.");
         }
      }

      // A switch's ports, MTU and uplinks (physical NICs of this host that no other switch uses); what the spec leaves
      // null stays.
      private void Apply(HostVirtualSwitch target, HostVirtualSwitchSpec spec)
      {
         if (spec.NumPorts < 1 || spec.NumPorts > 4088)
         {
            throw new VimFaultException("InvalidArgument", $"A virtual switch has from 1 to 4088 ports, not {spec.NumPorts}.");
         }
         if (spec.Mtu < 1 || spec.Mtu > 9000)
         {
            throw new VimFaultException("InvalidArgument", $"The MTU of a virtual switch is at most 9000 bytes, not {spec.Mtu}.");
         }
         foreach (var device in spec.Bridge ?? new string[0])
         {
            if (!NetworkInfo.Pnic.Any(p => p.Device == device))
            {
               throw new VimFaultException("NotFound", $"The host '{host.Name}' has no physical NIC named '{device}'.");
            }
            if (NetworkInfo.Vswitch.Any(s => s != target && s.Spec.Bridge.Contains(device)) || NetworkInfo.ProxySwitch.Any(p => p.Pnic.Contains(device)))
            {
               throw new VimFaultException("ResourceInUse", $"The physical NIC '{device}' is in use by another switch.");
            }
         }
         var current = target.Spec;
         target.Spec = new HostVirtualSwitchSpec
         {
            NumPorts = spec.NumPorts ?? current.NumPorts,
            Mtu = spec.Mtu ?? current.Mtu,
            Bridge = spec.Bridge?.Distinct().ToArray() ?? current.Bridge,
            Security = spec.Security ?? current.Security,
         };
         foreach (var portGroup in NetworkInfo.Portgroup.Where(p => p.Spec.VswitchName == target.Name))
         {
            Apply(portGroup, portGroup.Spec);
         }
      }

      // A port group's VLAN and security policy; a setting the policy leaves null is its switch's.
      internal void Apply(HostPortGroup target, HostPortGroupSpec spec)
      {
         if (spec.VlanId < 0 || spec.VlanId > 4095)
         {
            throw new VimFaultException("InvalidArgument", $"A VLAN id is from 0 to 4095, not {spec.VlanId}.");
         }
         var own = spec.Security ?? new HostNetworkSecurityPolicy();
         var inherited = Switch(spec.VswitchName).Spec.Security;
         target.Spec = new HostPortGroupSpec { Name = spec.Name, VlanId = spec.VlanId, VswitchName = spec.VswitchName, Security = own };
         target.ComputedSecurity = new HostNetworkSecurityPolicy
         {
            AllowPromiscuous = own.AllowPromiscuous ?? inherited.AllowPromiscuous,
            MacChanges = own.MacChanges ?? inherited.MacChanges,
            ForgedTransmits = own.ForgedTransmits ?? inherited.ForgedTransmits,
         };
      }
   }

   public partial class HostNetworkInfo : DynamicData
   {
      public HostVirtualSwitch[] Vswitch { get; set; } = new HostVirtualSwitch[0];
      public HostPortGroup[] Portgroup { get; set; } = new HostPortGroup[0];
      public PhysicalNic[] Pnic { get; set; } = new PhysicalNic[0];
      public HostVirtualNic[] Vnic { get; set; } = new HostVirtualNic[0];
      public HostVirtualNic[] ConsoleVnic { get; set; } = new HostVirtualNic[0];
      public HostProxySwitch[] ProxySwitch { get; set; } = new HostProxySwitch[0];
   }

   public partial class HostVirtualSwitch : DynamicData
   {
      public string Name { get; set; }
      public HostVirtualSwitchSpec Spec { get; set; }
   }

   // Bridge names the physical NICs the switch uplinks through.
   public partial class HostVirtualSwitchSpec : DynamicData
   {
      public int? NumPorts { get; set; }
      public int? Mtu { get; set; }
      public string[] Bridge { get; set; }
      public HostNetworkSecurityPolicy Security { get; set; }
   }

   public partial class HostPortGroup : DynamicData
   {
      public HostPortGroupSpec Spec { get; set; }
      // The policy in force: the port group's own settings, else its switch's.
      public HostNetworkSecurityPolicy ComputedSecurity { get; set; }
   }

   public partial class HostPortGroupSpec : DynamicData
   {
      public string Name { get; set; }
      public int VlanId { get; set; }
      public string VswitchName { get; set; }
      public HostNetworkSecurityPolicy Security { get; set; }
   }

   public partial class HostNetworkSecurityPolicy : DynamicData
   {
      public bool? AllowPromiscuous { get; set; }
      public bool? MacChanges { get; set; }
      public bool? ForgedTransmits { get; set; }
   }

   public partial class PhysicalNic : DynamicData
   {
      public string Device { get; set; }
      public string Mac { get; set; }
   }

   // A VMkernel or console NIC: on a port group of a standard switch (Portgroup) or of a distributed switch.
   public partial class HostVirtualNic : DynamicData
   {
      public string Device { get; set; }
      public string Mac { get; set; }
      public string Ip { get; set; }
      public string Portgroup { get; set; }
      public ManagedObjectReference DistributedPortgroup { get; set; }
   }

   // The host's part of a distributed switch: the physical NICs it uplinks through.
   public partial class HostProxySwitch : DynamicData
   {
      public ManagedObjectReference DistributedSwitch { get; set; }
      public string[] Pnic { get; set; } = new string[0];
   }

   public partial class StandInServer
   {
      // A host's managers, read from the host's elements once every entity exists (see inventory.xml).
      private HostSystem ReadHostConfig(XElement h, HostSystem host)
      {
         var network = new HostNetworkSystem(null, Ref("HostNetworkSystem", "networkSystem-" + host.MoRef.Value));
         var storage = new HostStorageSystem(null, Ref("HostStorageSystem", "storageSystem-" + host.MoRef.Value));
         host.ConfigManager = new HostConfigManager
         {
            NetworkSystem = AddManager(host, network),
            StorageSystem = AddManager(host, storage),
            DatastoreSystem = AddManager(host, new HostDatastoreSystem(null, Ref("HostDatastoreSystem", "datastoreSystem-" + host.MoRef.Value))),
         };
         links.Add(() =>
         {
            ReadNetwork(h, network);
            ReadStorage(h, host, storage);
         });
         return host;
      }

      // A manager of the host, which knows its host and server.
      private ManagedObjectReference AddManager(HostSystem host, HostManager manager)
      {
         manager.host = host;
         manager.server = this;
         return Add(manager);
      }

      // <pnic>, <vswitch> with its <portGroup>s, <vmknic> and <consoleNic> on a port group of the host or of a
      // distributed switch, and <proxySwitch> (the uplinks of a distributed switch).
      private void ReadNetwork(XElement h, HostNetworkSystem network)
      {
         var info = network.NetworkInfo;
         info.Pnic = h.Elements("pnic").Select(p => new PhysicalNic { Device = Text(p, "device"), Mac = Text(p, "mac") }).ToArray();
         info.ProxySwitch = h.Elements("proxySwitch").Select(p => new HostProxySwitch { DistributedSwitch = Ref("DistributedVirtualSwitch", Text(p, "distributedSwitch")), Pnic = Names(p, "nics") }).ToArray();
         foreach (var s in h.Elements("vswitch"))
         {
            info.Vswitch = info.Vswitch.Append(new HostVirtualSwitch
            {
               Name = Text(s, "name"),
               Spec = new HostVirtualSwitchSpec { NumPorts = Int(s, "numPorts") ?? 128, Mtu = Int(s, "mtu") ?? 1500, Bridge = Names(s, "nics"), Security = HostNetworkSystem.SwitchSecurity(Security(s)) },
            }).ToArray();
            foreach (var p in s.Elements("portGroup"))
            {
               var portGroup = new HostPortGroup { Spec = new HostPortGroupSpec { Name = Text(p, "name"), VlanId = Int(p, "vlan") ?? 0, VswitchName = Text(s, "name"), Security = Security(p) } };
               info.Portgroup = info.Portgroup.Append(portGroup).ToArray();
               JoinNetwork(network.host, portGroup.Spec.Name);
            }
         }
         foreach (var portGroup in info.Portgroup)
         {
            network.Apply(portGroup, portGroup.Spec);
         }
         info.Vnic = h.Elements("vmknic").Select(n => VirtualNic(n, network.host, info)).ToArray();
         info.ConsoleVnic = h.Elements("consoleNic").Select(n => VirtualNic(n, network.host, info)).ToArray();
      }

      private HostVirtualNic VirtualNic(XElement n, HostSystem host, HostNetworkInfo info)
      {
         string portGroup = Text(n, "portGroup");
         var nic = new HostVirtualNic { Device = Text(n, "device"), Mac = Text(n, "mac"), Ip = Text(n, "ip") };
         if (info.Portgroup.Any(p => p.Spec.Name == portGroup))
         {
            nic.Portgroup = portGroup;
         }
         else
         {
            nic.DistributedPortgroup = Named<DistributedVirtualPortgroup>(DatacenterOf(host), portGroup)?.MoRef;
         }
         return nic;
      }

      // Security settings of an element; one it does not give is null (inherited, for a port group).
      private static HostNetworkSecurityPolicy Security(XElement e) => new HostNetworkSecurityPolicy
      {
         AllowPromiscuous = Flag(e, "allowPromiscuous"),
         MacChanges = Flag(e, "macChanges"),
         ForgedTransmits = Flag(e, "forgedTransmits"),
      };

      private static bool? Flag(XElement e, string name) => Text(e, name) is string text ? text == "true" : (bool?)null;

      // A standard port group is also a network of its host's datacenter, by its name: the first host that has a port
      // group of that name adds the network, the last one that leaves it removes it.
      internal void JoinNetwork(HostSystem host, string name)
      {
         var dc = DatacenterOf(host);
         var network = NetworkOf(dc, name) ?? AddEntity(new Network(null, Ref("Network", "network-" + NewId())) { Name = name }, (Folder)Lookup(dc.NetworkFolder));
         network.Host = network.Host.Append(host.MoRef).ToArray();
      }

      internal void LeaveNetwork(HostSystem host, string name)
      {
         var dc = DatacenterOf(host);
         var network = NetworkOf(dc, name);
         network.Host = network.Host.Where(moRef => !moRef.Equals(host.MoRef)).ToArray();
         if (network.Host.Length == 0)
         {
            var folder = (Folder)Lookup(network.Parent);
            folder.ChildEntity = folder.ChildEntity.Where(moRef => !moRef.Equals(network.MoRef)).ToArray();
            objects.Remove(network.MoRef);
         }
      }

      private Network NetworkOf(Datacenter dc, string name) =>
         ((Folder)Lookup(dc.NetworkFolder)).ChildEntity.Select(moRef => objects[moRef]).OfType<Network>()
            .FirstOrDefault(network => network.GetType() == typeof(Network) && network.Name == name);
   }
}
