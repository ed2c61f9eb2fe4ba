using System;
using System.Collections.Generic;
using EvteTo.VimAutomation.ViCore.Interop.V1.DatastoreManagement;
using EvteTo.VimAutomation.ViCore.Interop.V1.Host.Storage.Scsi;
using EvteTo.VimAutomation.ViCore.Interop.V1.Inventory;
using EvteTo.VimAutomation.ViCore.Types.V1.Host.Storage.Scsi;
using EvteTo.VimAutomation.ViCore.Interop.V1.Task;

namespace EvteTo.VimAutomation.ViCore.Interop.V1.Service
{
   /// <summary>
   /// The datastores and datastore clusters of one connection, queried as InventoryService's are; the datastores
   /// hosts create, and the hosts' LUNs and their paths.
   /// </summary>
   public interface StorageService
   {
      /// <summary>
      /// Datastore clusters by id, narrowed by name.
      /// </summary>
      IEnumerable<DatastoreClusterInterop> GetDatastoreClusterStream(string[] id, string[] name);

      /// <summary>
      /// Datastore clusters by name that relate to one of the objects: under a folder or datacenter,
      /// holding a datastore, or holding a datastore of a VM or template; all of them when null.
      /// </summary>
      IEnumerable<DatastoreClusterInterop> GetDatastoreClusterStream(VIObjectInterop[] relatedObject, string[] name);

      /// <summary>
      /// The versions of the file system ("NFS" or "VMFS") the host creates datastores of; VMFS versions are major
      /// versions (5.0, 6.0).
      /// </summary>
      Version[] GetSupportedFileSystemVersions(VMHostInterop vmHost, string fileSystem);

      int[] GetSupportedVmfsBlockSizesMB(VMHostInterop vmHost);

      /// <summary>
      /// A datastore of the NFS export at path on the NFS servers; a null version is the host's default.
      /// </summary>
      DatastoreInterop NewNfsDatastore(VMHostInterop vmHost, string name, string[] nfsHost, string path, bool readOnly, bool kerberos,
         Version fileSystemVersion);

      /// <summary>
      /// A VMFS datastore on the host's LUN of the canonical name path; a null version is the newest the host supports.
      /// </summary>
      DatastoreInterop NewVmfsDatastore(VMHostInterop vmHost, string name, string path, int blockSizeMB, Version fileSystemVersion);

      IEnumerable<ScsiLunInterop> GetScsiLun(VMHostInterop vmHost);

      IEnumerable<ScsiLunPathInterop> GetScsiLunPath(ScsiLunInterop scsiLun);

      /// <summary>
      /// A preferred path (a name of the LUN's paths) makes the policy Fixed unless another is given; a round-robin
      /// limit of 0 turns it off. What is null stays as it is.
      /// </summary>
      ScsiLunInterop SetScsiLun(ScsiLunInterop scsiLun, ScsiLunMultipathPolicy? multipathPolicy, string preferredPath,
         int? commandsToSwitchPath, int? blocksToSwitchPath);

      /// <summary>
      /// Active brings the path up or takes it down (null: as it is; a dead path stays dead); preferred makes it the
      /// path of the LUN's Fixed policy.
      /// </summary>
      ScsiLunPathInterop SetScsiLunPath(ScsiLunPathInterop scsiLunPath, bool? active, bool preferred);

      /// <summary>
      /// Starts moving the datastore into the folder or datastore cluster, or into the datastore folder of
      /// the datacenter; its result is the moved datastore. A destination that the datastore's server does
      /// not hold throws DestinationNotFoundException.
      /// </summary>
      TaskInterop MoveDatastore(DatastoreInterop datastore, VIObjectInterop destination);

      /// <summary>
      /// The files and folders (DatastoreItem objects) in the datastore's folder of the datastore path
      /// ("[datastore] folder", "[datastore]" for its top), and with recursive those of every folder
      /// under it.
      /// </summary>
      IEnumerable<VIObjectCoreInterop> GetDatastoreItems(DatastoreInterop datastore, string datastorePath, bool recursive);
   }
}
