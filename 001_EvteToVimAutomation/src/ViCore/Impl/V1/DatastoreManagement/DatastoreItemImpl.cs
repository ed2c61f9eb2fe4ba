/*
 * Models the files and folders that a datastore browse returns. Each item's Id is its datastore
 * path, built from the folder it sits in and its name, and its name is also what it prints as. The
 * file and folder classes differ only in their type name, and a folder also keeps the datastore it
 * belongs to.
 */
using EvteTo.VimAutomation.ViCore.Interop.V1;
using EvteTo.VimAutomation.ViCore.Interop.V1.DatastoreManagement;
using EvteTo.VimAutomation.ViCore.Types.V1.DatastoreManagement;

namespace EvteTo.VimAutomation.ViCore.Impl.V1.DatastoreManagement
{
   /// <summary>
   /// A file or folder of a datastore as the datastore's browser found it; its Id is its datastore path.
   /// </summary>
   public abstract class DatastoreItemImpl : VIObjectCoreImpl, DatastoreItem
   {
      /// <summary>
      /// A folder path ending in "]" is the datastore's root, so the name follows a space;
      /// otherwise it follows a slash. For example, "[ds1]" and "a.vmx" give "[ds1] a.vmx", while
      /// "[ds1] vm" and "a.vmx" give "[ds1] vm/a.vmx".
      /// </summary>
      protected DatastoreItemImpl(VIAutomation client, string folderPath, string name, string typeName)
         : base(client, folderPath + (folderPath.EndsWith("]") ? " " : "/") + name, typeName)
      {
         FolderPath = folderPath;
         Name = name;
      }

      public string Name { get; }

      public string FolderPath { get; }

      public override string ToString()
      {
         return Name;
      }
   }

   public class DatastoreFileImpl : DatastoreItemImpl, DatastoreFile
   {
      public DatastoreFileImpl(VIAutomation client, string folderPath, string name) : base(client, folderPath, name, "DatastoreFile")
      {
      }
   }

   public class DatastoreFolderImpl : DatastoreItemImpl, DatastoreFolderInterop
   {
      /// <summary>
      /// The datastore is passed in by the caller rather than read from the path.
      /// </summary>
      public DatastoreFolderImpl(VIAutomation client, DatastoreInterop datastore, string folderPath, string name)
         : base(client, folderPath, name, "DatastoreFolder")
      {
         Datastore = datastore;
      }

      public DatastoreInterop Datastore { get; }
   }
}
