/*
 * The physical, VMkernel and service console adapter views each extend HostNicInterop, which joins
 * HostNic with VIObjectInterop, so any of them can stand where a HostNicInterop is taken.
 */
using EvteTo.VimAutomation.ViCore.Types.V1.Host.Networking.Nic;

namespace EvteTo.VimAutomation.ViCore.Interop.V1.Host.Networking.Nic
{
   public interface HostNicInterop : HostNic, VIObjectInterop
   {
   }

   public interface PhysicalNicInterop : PhysicalNic, HostNicInterop
   {
   }

   public interface HostVMKernelVirtualNicInterop : HostVMKernelVirtualNic, HostNicInterop
   {
   }

   public interface HostServiceConsoleVirtualNicInterop : HostServiceConsoleVirtualNic, HostNicInterop
   {
   }
}
