/*
 * Models a host's network adapters as parts of the host, each keyed by its device name and keeping
 * its host and MAC address. Physical adapters add nothing more. Virtual adapters add the IP from
 * their view and a port group name supplied by whoever builds them. The VMkernel and service
 * console classes differ only in their type name.
 */
using EvteTo.VimAutomation.ViCore.Interop.V1.Host.Networking.Nic;
using EvteTo.VimAutomation.ViCore.Interop.V1.Inventory;
using EvteTo.VimAutomation.ViCore.Types.V1.Inventory;

namespace EvteTo.VimAutomation.ViCore.Impl.V1.Host.Networking.Nic
{
   /// <summary>
   /// A network adapter of a host; its key on the host is its device name.
   /// </summary>
   public abstract class HostNicImpl<TView> : HostObjectImpl<TView>
   {
      /// <summary>
      /// The device name becomes the key, so "vmnic0" gives the Id "PhysicalNic-vmnic0" under the
      /// host's Uid.
      /// </summary>
      protected HostNicImpl(VMHostInterop host, TView view, string typeName, string device, string mac) : base(host, view, typeName, device)
      {
         VMHost = host;
         Mac = mac;
      }

      public VMHost VMHost { get; }

      public string Mac { get; }
   }

   public class PhysicalNicImpl : HostNicImpl<Vim.PhysicalNic>, PhysicalNicInterop
   {
      public PhysicalNicImpl(VMHostInterop host, Vim.PhysicalNic view) : base(host, view, "PhysicalNic", view.Device, view.Mac)
      {
      }
   }

   public abstract class HostVirtualNicImpl : HostNicImpl<Vim.HostVirtualNic>
   {
      /// <summary>
      /// The port group name comes from the caller and is not read from the view.
      /// </summary>
      protected HostVirtualNicImpl(VMHostInterop host, string typeName, Vim.HostVirtualNic view, string portGroupName)
         : base(host, view, typeName, view.Device, view.Mac)
      {
         PortGroupName = portGroupName;
      }

      public string IP
      {
         // Read from the view that was captured at construction, so it shows the address as it was
         // then.
         get { return View.Ip; }
      }

      public string PortGroupName { get; }
   }

   public class HostVMKernelVirtualNicImpl : HostVirtualNicImpl, HostVMKernelVirtualNicInterop
   {
      /// <summary>
      /// The only difference from the service console adapter is its type name, which sets the Id
      /// prefix.
      /// </summary>
      public HostVMKernelVirtualNicImpl(VMHostInterop host, Vim.HostVirtualNic view, string portGroupName)
         : base(host, "HostVMKernelVirtualNic", view, portGroupName)
      {
      }
   }

   public class HostServiceConsoleVirtualNicImpl : HostVirtualNicImpl, HostServiceConsoleVirtualNicInterop
   {
      public HostServiceConsoleVirtualNicImpl(VMHostInterop host, Vim.HostVirtualNic view, string portGroupName)
         : base(host, "HostServiceConsoleVirtualNic", view, portGroupName)
      {
      }
   }
}
