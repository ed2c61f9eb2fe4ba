using EvteTo.VimAutomation.ViCore.Types.V1.DatastoreManagement;

namespace EvteTo.VimAutomation.ViCore.Interop.V1.DatastoreManagement
{
   public interface DatastoreFolderInterop : DatastoreFolder, VIObjectCoreInterop
   {
      /// <summary>
      /// The datastore that holds the folder.
      /// </summary>
      DatastoreInterop Datastore { get; }
   }
}
