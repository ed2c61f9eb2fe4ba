using EvteTo.VimAutomation.Sdk.Types.V1;

namespace EvteTo.VimAutomation.ViCore.Types.V1.Host
{
   /// <summary>
   /// A PCI device of a host: Id is its PCI address, Name the device's name.
   /// </summary>
   public interface VMHostPciDevice : VIObject
   {
      PciDeviceClass DeviceClass { get; }

      string VendorName { get; }
   }

   /// <summary>
   /// The PCI base classes, each with its class code.
   /// </summary>
   public enum PciDeviceClass
   {
      unclassified_device = 0x00,
      mass_storage_controller = 0x01,
      network_controller = 0x02,
      display_controller = 0x03,
      multimedia_controller = 0x04,
      memory_controller = 0x05,
      bridge = 0x06,
      communication_controller = 0x07,
      generic_system_peripheral = 0x08,
      input_device_controller = 0x09,
      docking_station = 0x0a,
      processor = 0x0b,
      serial_bus_controller = 0x0c,
      wireless_controller = 0x0d,
      intelligent_controller = 0x0e,
      satellite_communications_controller = 0x0f,
      encryption_controller = 0x10,
      signal_processing_controller = 0x11,
      processing_accelerator = 0x12,
      non_essential_instrumentation = 0x13,
      coprocessor = 0x40,
      unassigned_class = 0xff,
   }
}
