namespace EvteTo.VimAutomation.ViCore.Types.V1.DatastoreManagement
{
   /// <summary>
   /// A datastore cluster: datastores managed as one.
   /// </summary>
   public interface DatastoreCluster : StorageResource
   {
   }
}
