namespace EvteTo.VimAutomation.ViCore.Types.V1.DatastoreManagement
{
   /// <summary>
   /// A datastore that hosts mount.
   /// </summary>
   public interface Datastore : StorageResource
   {
   }
}
