/*
 * Joins each virtual device type to the inside view of a named server object. The five device
 * kinds reach that view through one shared device view.
 */
using EvteTo.VimAutomation.ViCore.Types.V1.VirtualDevice;

namespace EvteTo.VimAutomation.ViCore.Interop.V1.VirtualDevice
{
   // The inside views of the virtual devices.

   public interface VirtualDeviceInterop : EvteTo.VimAutomation.ViCore.Types.V1.VirtualDevice.VirtualDevice, VIObjectInterop
   {
   }

   /// <summary>
   /// A hard disk can be handled both as a disk and as a generic device.
   /// </summary>
   public interface HardDiskInterop : HardDisk, VirtualDeviceInterop
   {
   }

   public interface CDDriveInterop : CDDrive, VirtualDeviceInterop
   {
   }

   public interface FloppyDriveInterop : FloppyDrive, VirtualDeviceInterop
   {
   }

   public interface NetworkAdapterInterop : NetworkAdapter, VirtualDeviceInterop
   {
   }

   public interface ScsiControllerInterop : ScsiController, VirtualDeviceInterop
   {
   }
}
