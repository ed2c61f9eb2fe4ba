using System.Collections.Generic;
using EvteTo.VimAutomation.ViCore.Interop.V1.DatastoreManagement;
using EvteTo.VimAutomation.ViCore.Interop.V1.Task;

namespace EvteTo.VimAutomation.ViCore.Interop.V1.Service
{
   /// <summary>
   /// The datastores and datastore clusters of one connection, queried as InventoryService's are.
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
      /// Starts moving the datastore into the folder or datastore cluster, or into the datastore folder of
      /// the datacenter; its result is the moved datastore. A destination that the datastore's server does
      /// not hold throws DestinationNotFoundException.
      /// </summary>
      TaskInterop MoveDatastore(DatastoreInterop datastore, VIObjectInterop destination);
   }
}
