using EvteTo.VimAutomation.ViCore.Types.V1.Host.Networking;

namespace EvteTo.VimAutomation.ViCore.Interop.V1.Host.Networking
{
   public interface DistributedSwitchInterop : DistributedSwitch, VIObjectInterop
   {
   }

   public interface VirtualSwitchInterop : VirtualSwitch, VIObjectInterop
   {
   }

   public interface VirtualPortGroupBaseInterop : VirtualPortGroupBase, VIObjectInterop
   {
   }

   public interface VirtualPortGroupInterop : VirtualPortGroup, VirtualPortGroupBaseInterop
   {
   }

   public interface DistributedPortGroupInterop : DistributedPortGroup, VirtualPortGroupBaseInterop
   {
   }
}
