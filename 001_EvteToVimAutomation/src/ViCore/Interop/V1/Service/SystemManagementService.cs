using System.Collections.Generic;
using EvteTo.VimAutomation.ViCore.Interop.V1.Host;
using EvteTo.VimAutomation.ViCore.Interop.V1.Inventory;
using EvteTo.VimAutomation.ViCore.Types.V1;
using EvteTo.VimAutomation.ViCore.Types.V1.Host;
using EvteTo.VimAutomation.ViCore.Types.V1.Host.Profile;

namespace EvteTo.VimAutomation.ViCore.Interop.V1.Service
{
   /// <summary>
   /// The configuration and hardware of the hosts of one connection, and its host profiles. A host
   /// that is not connected cannot be reached for its configuration (an error of that host).
   /// </summary>
   public interface SystemManagementService
   {
      List<HostServiceInterop> GetVMHostService(IEnumerable<VMHostInterop> vmHost);

      /// <summary>
      /// Starts the service and returns it as it is then.
      /// </summary>
      HostServiceInterop StartVMHostService(HostServiceInterop hostService);

      HostServiceInterop StopVMHostService(HostServiceInterop hostService);

      string[] GetVmHostNtpServer(VMHostInterop vmHost);

      /// <summary>
      /// Points the host at the syslog endpoints (null: none) and returns the endpoints it has then.
      /// </summary>
      NamedIPEndPoint[] SetVmHostSysLogServerEx(VMHostInterop vmHost, NamedIPEndPoint[] sysLogServers);

      /// <summary>
      /// The PCI devices of the hosts (all hosts when null) with one of the names (wildcards; any name
      /// when null) and of one of the classes (any class when null or empty).
      /// </summary>
      List<VMHostPciDevice> GetVMHostPciDevice(List<VMHostInterop> vmHost, string[] name, PciDeviceClass[] deviceClass);

      /// <summary>
      /// Gathers the hardware of the hosts, all at once, from each host itself after the checks of
      /// the certificate it presents that are not skipped (CA: trusted as a connection's certificate
      /// is; CN: issued to the host's name; revocation: not revoked). Without waitForAllData the
      /// records come as they are gathered; a host that fails is reported and left out.
      /// </summary>
      IEnumerable<VMHostHardware> GetVMHostHardware(List<VMHostInterop> vmHost, bool waitForAllData, bool skipCACheck, bool skipCNCheck,
         bool skipRevocationCheck);

      /// <summary>
      /// The host profiles whose names match the name (wildcards).
      /// </summary>
      List<VMHostProfile> GetVMHostProfile(string name);

      /// <summary>
      /// Creates a host profile from the profile document of the file.
      /// </summary>
      VMHostProfile ImportVMHostProfile(string filePath, string name, string description, VMHostInterop referenceHost);
   }
}
