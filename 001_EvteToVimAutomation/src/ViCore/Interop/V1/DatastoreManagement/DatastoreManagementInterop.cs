/*
 * Inside views of datastores and datastore clusters, both under StorageResourceInterop so either
 * can stand as one storage resource.
 */
using EvteTo.VimAutomation.ViCore.Types.V1.DatastoreManagement;

namespace EvteTo.VimAutomation.ViCore.Interop.V1.DatastoreManagement
{
   public interface StorageResourceInterop : StorageResource, VIObjectInterop
   {
   }

   public interface DatastoreInterop : Datastore, StorageResourceInterop
   {
   }

   public interface DatastoreClusterInterop : DatastoreCluster, StorageResourceInterop
   {
   }
}
