using System.Collections.Generic;
using EvteTo.VimAutomation.ViCore.Interop.V1.Host.Networking;
using EvteTo.VimAutomation.ViCore.Interop.V1.Host.Networking.Nic;
using EvteTo.VimAutomation.ViCore.Interop.V1.Inventory;

namespace EvteTo.VimAutomation.ViCore.Interop.V1.Service
{
   /// <summary>
   /// The networking of the hosts of one connection: standard switches and their port groups, their security
   /// policies, and the hosts' network adapters. A value left null stays as it is; each call returns the object as it
   /// is after the change.
   /// </summary>
   public interface VirtualNetworkService
   {
      VirtualSwitchInterop NewVirtualSwitch(VMHostInterop vmHost, string name, int? numPorts, string[] nic, int? mtu);

      /// <summary>
      /// Nic, when given, names all the physical NICs the switch uplinks through.
      /// </summary>
      VirtualSwitchInterop SetVirtualSwitch(VirtualSwitchInterop virtualSwitch, int? numPorts, string[] nic, int? mtu);

      VirtualPortGroupInterop NewVirtualPortGroup(VirtualSwitchInterop virtualSwitch, string name, int vLanId);

      VirtualPortGroupInterop SetVirtualPortGroup(VirtualPortGroupInterop portGroup, string name, int? vLanId);

      VirtualSwitchSecurityPolicyInterop GetSecurityPolicy(VirtualSwitchInterop virtualSwitch);

      VirtualPortGroupSecurityPolicyInterop GetSecurityPolicy(VirtualPortGroupInterop portGroup);

      VirtualSwitchSecurityPolicyInterop SetVirtualSwitchSecurityPolicy(VirtualSwitchSecurityPolicyInterop policy,
         bool? allowPromiscuous, bool? forgedTransmits, bool? macChanges);

      /// <summary>
      /// A setting given is the port group's own; else an Inherited flag true leaves it to the switch, and false makes
      /// the setting in force the port group's own.
      /// </summary>
      VirtualPortGroupSecurityPolicyInterop SetVirtualPortgroupSecurityPolicy(VirtualPortGroupSecurityPolicyInterop policy,
         bool? allowPromiscuous, bool? forgedTransmits, bool? macChanges,
         bool? allowPromiscuousInherited, bool? forgedTransmitsInherited, bool? macChangesInherited);

      /// <summary>
      /// The host's adapters of the kinds asked for, whose names match one of the names (with wildcards) and whose Id
      /// is one of the ids (all of them when null or empty).
      /// </summary>
      HostNicInterop[] GetVMHostNetworkAdapter(VMHostInterop vmHost, bool physical, bool console, bool vmKernel, string[] name, string[] id);

      /// <summary>
      /// The adapters on a switch, of the hosts given (all the switch's hosts when none): its physical NICs and the
      /// virtual NICs on its port groups (on the port groups given, when given), filtered as above.
      /// </summary>
      IEnumerable<HostNicInterop> GetVMHostNetworkAdapter(VirtualSwitchBaseInterop virtualSwitch, IList<VirtualPortGroupBaseInterop> portGroup,
         IList<VMHostInterop> vmHost, bool physical, bool console, bool vmKernel, string[] name, string[] id);

      /// <summary>
      /// The standard switches, their port groups and the physical NICs of every host whose names match the name
      /// (with wildcards): the objects of a name that the inventory does not hold.
      /// </summary>
      IEnumerable<VIObjectInterop> GetHostNetworkObjects(string name);
   }
}
