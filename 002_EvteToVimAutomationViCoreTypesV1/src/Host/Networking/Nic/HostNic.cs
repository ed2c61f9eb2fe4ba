using EvteTo.VimAutomation.Sdk.Types.V1;
using EvteTo.VimAutomation.ViCore.Types.V1.Inventory;

namespace EvteTo.VimAutomation.ViCore.Types.V1.Host.Networking.Nic
{
   /// <summary>
   /// A network adapter of a host, named by its device (vmnic0, vmk0, vswif0).
   /// </summary>
   public interface HostNic : VIObject
   {
      VMHost VMHost { get; }

      string Mac { get; }
   }

   public interface PhysicalNic : HostNic
   {
   }

   /// <summary>
   /// A virtual adapter of the host itself, on a port group of a standard or distributed switch.
   /// </summary>
   public interface HostVirtualNic : HostNic
   {
      string IP { get; }

      string PortGroupName { get; }
   }

   public interface HostVMKernelVirtualNic : HostVirtualNic
   {
   }

   public interface HostServiceConsoleVirtualNic : HostVirtualNic
   {
   }
}
