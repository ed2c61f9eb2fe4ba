/*
 * Presents a host's networking as PowerShell objects: distributed switches and port groups as
 * inventory entities, and standard switches, their port groups and their security policies as
 * parts of the host. A standard port group hangs under the host, not under its switch, yet keeps
 * its switch. The security policies take the settings in force from the view they are built from.
 * The port group's policy also compares these with the port group's own settings to tell which
 * ones are inherited.
 */
using EvteTo.VimAutomation.ViCore.Interop.V1;
using EvteTo.VimAutomation.ViCore.Interop.V1.Host.Networking;
using EvteTo.VimAutomation.ViCore.Interop.V1.Inventory;
using EvteTo.VimAutomation.ViCore.Types.V1.Host.Networking;
using EvteTo.VimAutomation.ViCore.Types.V1.Inventory;

namespace EvteTo.VimAutomation.ViCore.Impl.V1.Host.Networking
{
   public class DistributedSwitchImpl : VIObjectImpl<Vim.DistributedVirtualSwitch>, DistributedSwitchInterop
   {
      public DistributedSwitchImpl(VIAutomation client, Vim.DistributedVirtualSwitch view) : base(client, view, "DistributedSwitch")
      {
      }
   }

   public class DistributedPortGroupImpl : VIObjectImpl<Vim.DistributedVirtualPortgroup>, DistributedPortGroupInterop
   {
      public DistributedPortGroupImpl(VIAutomation client, Vim.DistributedVirtualPortgroup view) : base(client, view, "DistributedPortGroup")
      {
      }

      public VirtualSwitchBase VirtualSwitch
      {
         get
         {
            var client = ((VIObjectCoreInterop)this).Client;
            // The switch object is made from the port group's config on every read, not stored.
            return (VirtualSwitchBase)ViewConverter.ToObject(client, View.Config.DistributedVirtualSwitch);
         }
      }
   }

   /// <summary>
   /// A standard switch of a host; its key on the host is its name.
   /// </summary>
   public class VirtualSwitchImpl : HostObjectImpl<Vim.HostVirtualSwitch>, VirtualSwitchInterop
   {
      /// <summary>
      /// Its Id is "VirtualSwitch-" plus the switch name, for example "VirtualSwitch-vSwitch0".
      /// </summary>
      public VirtualSwitchImpl(VMHostInterop host, Vim.HostVirtualSwitch view) : base(host, view, "VirtualSwitch", view.Name)
      {
         VMHost = host;
      }

      public VMHost VMHost { get; }

      public int NumPorts
      {
         // Reads the spec on each access; the spec must carry a port count, because .Value on an
         // empty nullable throws.
         get { return View.Spec.NumPorts.Value; }
      }

      public int Mtu
      {
         get { return View.Spec.Mtu.Value; }
      }

      public string[] Nic
      {
         get { return View.Spec.Bridge; }
      }
   }

   /// <summary>
   /// A port group of a standard switch; its key on the host is its name.
   /// </summary>
   public class VirtualPortGroupImpl : HostObjectImpl<Vim.HostPortGroup>, VirtualPortGroupInterop
   {
      public VirtualPortGroupImpl(VirtualSwitchImpl virtualSwitch, Vim.HostPortGroup view)
         : base((VMHostInterop)virtualSwitch.VMHost, view, "VirtualPortGroup", view.Spec.Name)
      {
         VirtualSwitch = virtualSwitch;
      }

      public VirtualSwitchBase VirtualSwitch { get; }

      public int VLanId
      {
         get { return View.Spec.VlanId; }
      }
   }

   /// <summary>
   /// The settings in force, read with the switch or port group it belongs to; its Uid is under that object's.
   /// </summary>
   public abstract class SecurityPolicyImpl : VIObjectCoreImpl, SecurityPolicy
   {
      protected SecurityPolicyImpl(VIObjectInterop owner, Vim.HostNetworkSecurityPolicy inForce)
         : base(owner.Client, owner.Id, "SecurityPolicy", owner.Uid)
      {
         // A setting that is absent (null) counts as false.
         AllowPromiscuous = inForce.AllowPromiscuous == true;
         ForgedTransmits = inForce.ForgedTransmits == true;
         MacChanges = inForce.MacChanges == true;
      }

      public bool AllowPromiscuous { get; }

      public bool ForgedTransmits { get; }

      public bool MacChanges { get; }
   }

   public class VirtualSwitchSecurityPolicyImpl : SecurityPolicyImpl, VirtualSwitchSecurityPolicyInterop
   {
      /// <summary>
      /// A standard switch's policy comes from its own spec, since it has nothing above it to
      /// inherit from.
      /// </summary>
      public VirtualSwitchSecurityPolicyImpl(VirtualSwitchImpl virtualSwitch) : base(virtualSwitch, virtualSwitch.View.Spec.Security)
      {
         VirtualSwitch = virtualSwitch;
      }

      public VirtualSwitch VirtualSwitch { get; }
   }

   /// <summary>
   /// A setting the port group leaves to its switch is Inherited.
   /// </summary>
   public class VirtualPortGroupSecurityPolicyImpl : SecurityPolicyImpl, VirtualPortGroupSecurityPolicyInterop
   {
      /// <summary>
      /// The base gets the computed policy, so the three flags show what is in force, while the
      /// Inherited flags are read from the port group's own spec.
      /// </summary>
      public VirtualPortGroupSecurityPolicyImpl(VirtualPortGroupImpl portGroup) : base(portGroup, portGroup.View.ComputedSecurity)
      {
         VirtualPortGroup = portGroup;
         var own = portGroup.View.Spec.Security;
         // Null in the port group's own spec means the value comes from the switch.
         AllowPromiscuousInherited = own.AllowPromiscuous == null;
         ForgedTransmitsInherited = own.ForgedTransmits == null;
         MacChangesInherited = own.MacChanges == null;
      }

      public VirtualPortGroup VirtualPortGroup { get; }

      public bool AllowPromiscuousInherited { get; }

      public bool ForgedTransmitsInherited { get; }

      public bool MacChangesInherited { get; }
   }
}
