/*
 * Handles host storage. Datastores are created through a host's datastore system, while LUNs and
 * paths are read and changed through its storage system. The objects returned after a change are
 * always read again from the server: Lun finds the LUN again by canonical name, and Path finds the
 * path again by name through the re-read LUN. SetScsiLunPath builds on SetScsiLun to mark a path
 * as preferred.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using EvteTo.VimAutomation.ViCore.Impl.V1.Host.Storage.Scsi;
using EvteTo.VimAutomation.ViCore.Interop.V1.DatastoreManagement;
using EvteTo.VimAutomation.ViCore.Interop.V1.Host.Storage.Scsi;
using EvteTo.VimAutomation.ViCore.Interop.V1.Inventory;
using EvteTo.VimAutomation.ViCore.Types.V1.Host.Storage.Scsi;

namespace EvteTo.VimAutomation.ViCore.Impl.V1.Service
{
   /// <summary>
   /// The hosts' part: datastores through each host's datastore system, LUNs and paths through its storage system.
   /// </summary>
   internal partial class StorageServiceImpl
   {
      public Version[] GetSupportedFileSystemVersions(VMHostInterop vmHost, string fileSystem)
      {
         var capability = Host(vmHost).Capability;
         // Only the exact text "NFS" selects the NFS list; any other file system name gets the
         // VMFS major versions.
         return fileSystem == "NFS"
            ? capability.SupportedNfsVersion.Select(version => Version.Parse(version.Contains('.') ? version : version + ".0")).ToArray()
            : capability.SupportedVmfsMajorVersion.Select(major => new Version(major, 0)).ToArray();
      }

      public int[] GetSupportedVmfsBlockSizesMB(VMHostInterop vmHost)
      {
         return Host(vmHost).Capability.SupportedVmfsBlockSizeMB;
      }

      public DatastoreInterop NewNfsDatastore(VMHostInterop vmHost, string name, string[] nfsHost, string path, bool readOnly, bool kerberos,
         Version fileSystemVersion)
      {
         var spec = new Vim.HostNasVolumeSpec
         {
            RemoteHostNames = nfsHost,
            RemotePath = path,
            LocalPath = name,
            ReadOnly = readOnly,
            Kerberos = kerberos,
            Version = fileSystemVersion == null ? null : fileSystemVersion.Minor == 0 ? fileSystemVersion.Major.ToString() : fileSystemVersion.ToString(2),
         };
         // The datastore system is reached through the host's configuration managers.
         var system = HostManager<Vim.HostDatastoreSystem>(vmHost, manager => manager.DatastoreSystem);
         // The returned reference is fetched as a view and converted to a datastore object.
         return (DatastoreInterop)ViewConverter.ToObject(Client, GetView(Call(() => system.CreateNasDatastore(spec))));
      }

      public DatastoreInterop NewVmfsDatastore(VMHostInterop vmHost, string name, string path, int blockSizeMB, Version fileSystemVersion)
      {
         // The path names the LUN, and only the major part of the version is sent.
         var spec = new Vim.VmfsDatastoreCreateSpec { DatastoreName = name, Lun = path, MajorVersion = fileSystemVersion?.Major, BlockSizeMB = blockSizeMB };
         var system = HostManager<Vim.HostDatastoreSystem>(vmHost, manager => manager.DatastoreSystem);
         return (DatastoreInterop)ViewConverter.ToObject(Client, GetView(Call(() => system.CreateVmfsDatastore(spec))));
      }

      public IEnumerable<ScsiLunInterop> GetScsiLun(VMHostInterop vmHost)
      {
         // ToList builds the LUN objects at once from the storage system's current LUN list.
         return StorageSystem(vmHost).ScsiLun.Select(lun => new ScsiLunImpl(vmHost, lun)).ToList();
      }

      public IEnumerable<ScsiLunPathInterop> GetScsiLunPath(ScsiLunInterop scsiLun)
      {
         // The LUN is read again first, so the paths listed are the current ones and not those of
         // the caller's copy.
         var lun = Lun(scsiLun);
         return lun.View.Path.Select(path => new ScsiLunPathImpl(lun, path)).ToList();
      }

      public ScsiLunInterop SetScsiLun(ScsiLunInterop scsiLun, ScsiLunMultipathPolicy? multipathPolicy, string preferredPath,
         int? commandsToSwitchPath, int? blocksToSwitchPath)
      {
         var current = Lun(scsiLun);
         // An explicit policy wins. Otherwise, giving only a preferred path switches to Fixed, and
         // giving neither keeps the current policy.
         var policy = multipathPolicy ?? (preferredPath != null ? ScsiLunMultipathPolicy.Fixed : current.MultipathPolicy);
         var spec = new Vim.HostMultipathPolicy
         {
            Policy = policy.ToString(),
            Prefer = preferredPath ?? current.View.Policy.Prefer,
            CommandsToSwitchPath = commandsToSwitchPath,
            BlocksToSwitchPath = blocksToSwitchPath,
         };
         var system = StorageSystem((VMHostInterop)scsiLun.VMHost);
         // The LUN is addressed on the server by its canonical name.
         Call(() => system.SetMultipathLunPolicy(scsiLun.CanonicalName, spec));
         // The LUN is read again, so the result shows the policy the server applied.
         return Lun(scsiLun);
      }

      public ScsiLunPathInterop SetScsiLunPath(ScsiLunPathInterop scsiLunPath, bool? active, bool preferred)
      {
         var lun = (ScsiLunInterop)scsiLunPath.ScsiLun;
         var system = StorageSystem((VMHostInterop)lun.VMHost);
         // The path's state is read fresh, and only a change that differs from it is sent.
         var state = Path(scsiLunPath).State;
         if (active == true && state != ScsiLunPathState.Active)
         {
            Call(() => system.EnableMultipathPath(scsiLunPath.Name));
         }
         // Disabling applies only to an active or standby path; a path in any other state is left
         // as it is.
         if (active == false && (state == ScsiLunPathState.Active || state == ScsiLunPathState.Standby))
         {
            Call(() => system.DisableMultipathPath(scsiLunPath.Name));
         }
         if (preferred)
         {
            // A preferred path switches the LUN to Fixed with this path preferred, leaving the
            // round-robin limits null.
            SetScsiLun(lun, ScsiLunMultipathPolicy.Fixed, scsiLunPath.Name, null, null);
         }
         // The path is read again, so the result reflects the enable, disable or preference
         // change.
         return Path(scsiLunPath);
      }

      private Vim.HostSystem Host(VMHostInterop vmHost)
      {
         return (Vim.HostSystem)GetView(vmHost);
      }

      private Vim.HostStorageSystem StorageSystem(VMHostInterop vmHost)
      {
         return HostManager<Vim.HostStorageSystem>(vmHost, manager => manager.StorageSystem);
      }

      /// <summary>
      /// The LUN as it is now.
      /// </summary>
      private ScsiLunImpl Lun(ScsiLunInterop scsiLun)
      {
         var host = (VMHostInterop)scsiLun.VMHost;
         // The LUN is matched on the host's current list by its canonical name; when it is absent,
         // a not-found error is thrown.
         var view = StorageSystem(host).ScsiLun.FirstOrDefault(lun => lun.CanonicalName == scsiLun.CanonicalName) ?? throw NotFound("ScsiLun", scsiLun.CanonicalName);
         return new ScsiLunImpl(host, view);
      }

      private ScsiLunPathInterop Path(ScsiLunPathInterop scsiLunPath)
      {
         // The paths are listed through a re-read LUN and matched by name; when the name is
         // missing, a not-found error is thrown.
         return GetScsiLunPath((ScsiLunInterop)scsiLunPath.ScsiLun).FirstOrDefault(path => path.Name == scsiLunPath.Name)
            ?? throw NotFound("ScsiLunPath", scsiLunPath.Name);
      }
   }
}
