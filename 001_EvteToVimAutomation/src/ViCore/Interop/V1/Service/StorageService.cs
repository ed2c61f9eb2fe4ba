using System.Collections.Generic;
using EvteTo.VimAutomation.ViCore.Interop.V1.DatastoreManagement;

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
   }
}
