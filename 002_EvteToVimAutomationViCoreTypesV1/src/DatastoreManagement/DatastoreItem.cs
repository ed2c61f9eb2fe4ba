using EvteTo.VimAutomation.Sdk.Types.V1;

namespace EvteTo.VimAutomation.ViCore.Types.V1.DatastoreManagement
{
   /// <summary>
   /// A file or folder of a datastore; FolderPath is the datastore path of the folder that holds it
   /// ("[datastore] folder/sub", "[datastore]" for the datastore's top), and its Id its own.
   /// </summary>
   public interface DatastoreItem : VIObjectCore
   {
      string Name { get; }

      string FolderPath { get; }
   }

   public interface DatastoreFile : DatastoreItem
   {
   }

   public interface DatastoreFolder : DatastoreItem
   {
   }

   public enum DatastoreItemType
   {
      Folder,
      File,
   }
}
