using System.Linq;
using EvteTo.VimAutomation.ViCore.Interop.V1;
using EvteTo.VimAutomation.ViCore.Interop.V1.DatastoreManagement;

namespace EvteTo.VimAutomation.ViCore.Cmdlets.Provider.DatastoreProvider
{
   public partial class DatastoreDriveInfo
   {
      /// <summary>
      /// The datastore that the path (relative to the root item) leads to, and in datastorePath the
      /// datastore path of the rest ("[datastore1] folder/name"); null and empty when it leads to none.
      /// </summary>
      private DatastoreInterop GetDatastoreFromPath(VIObjectCoreInterop rootItem, string rootPath, string relativePath, out string datastorePath)
      {
         string[] parts = InventoryViewService.Parts(relativePath);
         for (int used = 0; used <= parts.Length; used++)
         {
            var item = used == 0 ? rootItem : GetItem((VIObjectInterop) rootItem, rootPath, "\\" + string.Join("\\", parts, 0, used));
            if (item is DatastoreInterop datastore)
            {
               datastorePath = ("[" + datastore.Name + "] " + string.Join("/", parts.Skip(used))).TrimEnd();
               return datastore;
            }
         }
         datastorePath = string.Empty;
         return null;
      }
   }
}
