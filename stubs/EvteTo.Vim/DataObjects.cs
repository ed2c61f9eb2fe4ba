// Stands in for the platform's web-services client library: the data objects that views and calls carry.
using System;

namespace EvteTo.Vim
{
   public enum ManagedEntityStatus { gray, green, yellow, red }

   public enum VirtualMachinePowerState { poweredOff, poweredOn, suspended }

   public enum TaskInfoState { queued, running, success, error }

   public partial class DynamicData
   {
      // A view or value handed to a client is a copy: later changes on the server do not reach it.
      internal static object Copy(object value)
      {
         object copy;
         if (value is DynamicData data)
         {
            copy = data.MemberwiseClone();
         }
         else if (value is ViewBase view)
         {
            copy = view.ShallowCopy();
         }
         else if (value is Array array)
         {
            var copied = (Array)array.Clone();
            for (int i = 0; i < copied.Length; i++)
            {
               copied.SetValue(Copy(copied.GetValue(i)), i);
            }
            return copied;
         }
         else
         {
            return value;
         }
         foreach (var property in copy.GetType().GetProperties())
         {
            if (property.SetMethod != null && property.GetIndexParameters().Length == 0 && property.Name != nameof(ViewBase.Client))
            {
               property.SetValue(copy, Copy(property.GetValue(copy)));
            }
         }
         return copy;
      }
   }

   public partial class AboutInfo : DynamicData
   {
      public string Name { get; set; }
      public string FullName { get; set; }
      public string Version { get; set; }
      public string Build { get; set; }
      // VirtualCenter for a management server, HostAgent for a host's own endpoint.
      public string ApiType { get; set; }
   }

   public partial class ServiceContent : DynamicData
   {
      public AboutInfo About { get; set; }
      public ManagedObjectReference LicenseManager { get; set; }
   }

   public partial class UserSession : DynamicData
   {
      public string Key { get; set; }
      public string UserName { get; set; }
   }

   public partial class KeyAnyValue : DynamicData
   {
      public string Key { get; set; }
      public object Value { get; set; }
   }

   public partial class ElementDescription : DynamicData
   {
      public string Label { get; set; }
      public string Summary { get; set; }
   }

   public partial class LocalizedMethodFault : DynamicData
   {
      public string FaultName { get; set; }
      public string LocalizedMessage { get; set; }
   }

   public partial class LicenseManagerLicenseInfo : DynamicData
   {
      public string LicenseKey { get; set; }
      public string EditionKey { get; set; }
      public string Name { get; set; }
      public KeyAnyValue[] Properties { get; set; }
   }

   public partial class LicenseManagerEvaluationInfo : DynamicData
   {
      public KeyAnyValue[] Properties { get; set; }
   }

   public partial class HostListSummary : DynamicData
   {
      public HostHardwareSummary Hardware { get; set; }
      public HostConfigSummary Config { get; set; }
   }

   public partial class HostConfigSummary : DynamicData
   {
      public AboutInfo Product { get; set; }
   }

   public partial class HostHardwareSummary : DynamicData
   {
      public string Vendor { get; set; }
      public string Model { get; set; }
      public string Uuid { get; set; }
      public long MemorySize { get; set; }
      public string CpuModel { get; set; }
      public short NumCpuPkgs { get; set; }
      public short NumCpuCores { get; set; }
   }

   public partial class HostRuntimeInfo : DynamicData
   {
      public HealthSystemRuntime HealthSystemRuntime { get; set; }
   }

   public partial class HealthSystemRuntime : DynamicData
   {
      public HostSystemHealthInfo SystemHealthInfo { get; set; }
      public HostHardwareStatusInfo HardwareStatusInfo { get; set; }
   }

   public partial class HostSystemHealthInfo : DynamicData
   {
      public HostNumericSensorInfo[] NumericSensorInfo { get; set; }
   }

   public partial class HostNumericSensorInfo : DynamicData
   {
      public string Name { get; set; }
      public ElementDescription HealthState { get; set; }
      public long CurrentReading { get; set; }
      public int UnitModifier { get; set; }
      public string BaseUnits { get; set; }
      public string SensorType { get; set; }
   }

   public partial class HostHardwareStatusInfo : DynamicData
   {
      public HostHardwareElementInfo[] MemoryStatusInfo { get; set; }
      public HostHardwareElementInfo[] CpuStatusInfo { get; set; }
      public HostHardwareElementInfo[] StorageStatusInfo { get; set; }
   }

   public partial class HostHardwareElementInfo : DynamicData
   {
      public string Name { get; set; }
      public ElementDescription Status { get; set; }
   }

   public partial class DatastoreSummary : DynamicData
   {
      public long Capacity { get; set; }
      public long FreeSpace { get; set; }
      public long? Uncommitted { get; set; }
      public string Type { get; set; }
   }

   public partial class DatastoreInfo : DynamicData
   {
      public DateTime? Timestamp { get; set; }
   }

   public partial class VirtualMachineConfigInfo : DynamicData
   {
      public string GuestFullName { get; set; }
      public string Uuid { get; set; }
      public VirtualHardware Hardware { get; set; }
   }

   public partial class VirtualHardware : DynamicData
   {
      public int NumCPU { get; set; }
      public int? NumCoresPerSocket { get; set; }
      public int MemoryMB { get; set; }
   }

   public partial class GuestInfo : DynamicData
   {
      public string ToolsRunningStatus { get; set; }
      public string ToolsVersionStatus2 { get; set; }
   }

   public partial class VirtualMachineRuntimeInfo : DynamicData
   {
      public VirtualMachinePowerState PowerState { get; set; }
      public bool? ToolsInstallerMounted { get; set; }
   }

   public partial class VirtualMachineSnapshotInfo : DynamicData
   {
      public ManagedObjectReference CurrentSnapshot { get; set; }
      public VirtualMachineSnapshotTree[] RootSnapshotList { get; set; }
   }

   public partial class VirtualMachineSnapshotTree : DynamicData
   {
      public ManagedObjectReference Snapshot { get; set; }
      public string Name { get; set; }
      public DateTime CreateTime { get; set; }
      public VirtualMachineSnapshotTree[] ChildSnapshotList { get; set; }
   }

   public partial class TaskInfo : DynamicData
   {
      public string Key { get; set; }
      public ManagedObjectReference Task { get; set; }
      public TaskInfoState State { get; set; }
      public LocalizedMethodFault Error { get; set; }
      public object Result { get; set; }
   }
}
