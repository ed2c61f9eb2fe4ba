/*
 * Inside views of standard and distributed switches and port groups, under shared base interfaces
 * so code can handle either kind of switch or port group.
 */
using EvteTo.VimAutomation.ViCore.Interop.V1.Task;
using EvteTo.VimAutomation.ViCore.Interop.V1.VirtualDevice;
using EvteTo.VimAutomation.ViCore.Types.V1.Host.Networking;

namespace EvteTo.VimAutomation.ViCore.Interop.V1.Host.Networking
{
   public interface VirtualSwitchBaseInterop : VirtualSwitchBase, VIObjectInterop
   {
   }

   public interface DistributedSwitchInterop : DistributedSwitch, VirtualSwitchBaseInterop
   {
   }

   public interface VirtualSwitchInterop : VirtualSwitch, VirtualSwitchBaseInterop
   {
   }

   public interface VirtualPortGroupBaseInterop : VirtualPortGroupBase, VIObjectInterop
   {
      /// <summary>
      /// Connects the adapter to this port group.
      /// </summary>
      TaskInterop AttachNetworkAdapter(NetworkAdapterInterop networkAdapter)
      {
         // The default method hands the adapter and this port group to the owning connection's
         // VirtualDeviceService, so every kind of port group attaches the same way and the caller
         // gets the returned task.
         return Client.VirtualDeviceService.SetVirtualNetworkAdapter(networkAdapter, this);
      }
   }

   public interface VirtualPortGroupInterop : VirtualPortGroup, VirtualPortGroupBaseInterop
   {
   }

   public interface DistributedPortGroupInterop : DistributedPortGroup, VirtualPortGroupBaseInterop
   {
   }

   public interface VirtualSwitchSecurityPolicyInterop : VirtualSwitchSecurityPolicy, VIObjectCoreInterop
   {
   }

   public interface VirtualPortGroupSecurityPolicyInterop : VirtualPortgroupSecurityPolicy, VIObjectCoreInterop
   {
   }
}
