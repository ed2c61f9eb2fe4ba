/*
 * Carries every input of one NewVM request as settable properties, with no checks, defaults or
 * logic of its own, so callers fill it and pass the whole object in one call. The nullable enum
 * settings can stay null and take the server's default, while the plain value types cannot.
 */
using System.Collections.Generic;
using EvteTo.VimAutomation.ViCore.Interop.V1.DatastoreManagement;
using EvteTo.VimAutomation.ViCore.Interop.V1.Host.Networking;
using EvteTo.VimAutomation.ViCore.Interop.V1.Inventory;
using EvteTo.VimAutomation.ViCore.Interop.V1.OSCustomization;
using EvteTo.VimAutomation.ViCore.Types.V1;
using EvteTo.VimAutomation.ViCore.Types.V1.Cluster;
using EvteTo.VimAutomation.ViCore.Types.V1.VirtualDevice;
using EvteTo.VimAutomation.ViCore.Types.V1.VM;

namespace EvteTo.VimAutomation.ViCore.Interop.V1.Service.Parameters
{
   /// <summary>
   /// What a new VM is made of (VmService.NewVM): where it goes, its disks (new ones of the sizes in MB,
   /// existing ones by path), devices, networks or port groups, and settings; a null setting is the
   /// server's default.
   /// </summary>
   public class NewVmParameters
   {
      public VMHostInterop Host { get; set; }
      public string Name { get; set; }
      public VIContainerInterop ResourceContainer { get; set; }
      public FolderInterop Location { get; set; }
      public StorageResourceInterop Datastore { get; set; }
      /// <summary>
      /// Nothing here checks that the arrays are non-null, that the sizes are positive or that the
      /// paths exist.
      /// </summary>
      public long[] DiskSizes { get; set; }
      public string[] DiskPaths { get; set; }
      public VirtualDiskStorageFormat? DiskStorageFormat { get; set; }
      /// <summary>
      /// Not nullable, so an unset MemorySize is 0, CpuCount is 0 and the bool flags are false, and
      /// an unset value cannot be told from an explicit zero or false.
      /// </summary>
      public long MemorySize { get; set; }
      public int CpuCount { get; set; }
      public bool HasFloppy { get; set; }
      public bool HasCD { get; set; }
      public string GuestId { get; set; }
      public string AlternateGuestName { get; set; }
      public string[] Networks { get; set; }
      public OSCustomizationSpecInterop Customization { get; set; }
      public bool AllowNested { get; set; }
      /// <summary>
      /// Unless this is true, the task NewVM returns has already finished, and its failure surfaces
      /// as the module's error.
      /// </summary>
      public bool IsRequestedAsync { get; set; }
      public string Description { get; set; }
      public HARestartPriority? HaRestartPriority { get; set; }
      public HAIsolationResponse? HaIsolationResponse { get; set; }
      public DrsAutomationLevel? DrsAutomationLevel { get; set; }
      public VMSwapfilePolicy? VMSwapfilePolicy { get; set; }
      public VMVersion? VMVersion { get; set; }
      public AdvancedOption[] Options { get; set; }
      public IEnumerable<VirtualPortGroupBaseInterop> Portgroup { get; set; }
   }
}
