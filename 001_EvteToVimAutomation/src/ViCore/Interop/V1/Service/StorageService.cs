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

      /// <summary>
      /// The files and folders (DatastoreItem objects) in the datastore's folder of the datastore path
      /// ("[datastore] folder", "[datastore]" for its top), and with recursive those of every folder
      /// under it.
      /// </summary>
      IEnumerable<VIObjectCoreInterop> GetDatastoreItems(DatastoreInterop datastore, string datastorePath, bool recursive);
   }
}
