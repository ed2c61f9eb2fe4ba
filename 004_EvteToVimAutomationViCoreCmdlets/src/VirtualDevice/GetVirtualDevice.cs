using System.Collections.Generic;
using System.Linq;
using System.Management.Automation;
using EvteTo.VimAutomation.ViCore.Interop.V1;
using EvteTo.VimAutomation.ViCore.Interop.V1.Task;
using EvteTo.VimAutomation.ViCore.Interop.V1.VirtualDevice;
using EvteTo.VimAutomation.ViCore.Types.V1.VirtualDevice;

namespace EvteTo.VimAutomation.ViCore.Cmdlets.Commands.VirtualDevice
{
   /// <summary>
   /// A getter of the devices of one kind of the VMs, templates and snapshots it is given, by Name
   /// (with wildcards); names that match nothing are reported at the end.
   /// </summary>
   public abstract class VirtualDeviceListGetter<T> : VirtualDeviceGetter where T : class, VirtualDeviceInterop
   {
      protected override List<TaskInterop> DoWork(VIAutomation client, List<VIObjectCoreInterop> moList)
      {
         foreach (var device in client.VirtualDeviceService.GetVirtualDevice<T>(moList.Select(parent => parent.Uid), _id, Name))
         {
            WriteObject(device);
         }
         return null;
      }
   }

   [Cmdlet(VerbsCommon.Get, "HardDisk")]
   [OutputType(typeof(HardDisk))]
   public class GetHardDisk : VirtualDeviceListGetter<HardDiskInterop>
   {
   }

   [Cmdlet(VerbsCommon.Get, "CDDrive")]
   [OutputType(typeof(CDDrive))]
   public class GetCDDrive : VirtualDeviceListGetter<CDDriveInterop>
   {
   }

   [Cmdlet(VerbsCommon.Get, "FloppyDrive")]
   [OutputType(typeof(FloppyDrive))]
   public class GetFloppyDrive : VirtualDeviceListGetter<FloppyDriveInterop>
   {
   }

   [Cmdlet(VerbsCommon.Get, "NetworkAdapter")]
   [OutputType(typeof(NetworkAdapter))]
   public class GetNetworkAdapter : VirtualDeviceListGetter<NetworkAdapterInterop>
   {
   }
}
