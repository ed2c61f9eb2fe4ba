using System;
using System.Collections.Generic;
using System.Linq;
using System.Management.Automation;
using EvteTo.VimAutomation.Sdk.Types.V1.ErrorHandling.VimException;
using EvteTo.VimAutomation.Sdk.Util10.ErrorHandling;
using EvteTo.VimAutomation.ViCore.Interop.V1;
using EvteTo.VimAutomation.ViCore.Interop.V1.DatastoreManagement;
using EvteTo.VimAutomation.ViCore.Interop.V1.Inventory;
using EvteTo.VimAutomation.ViCore.Types.V1.DatastoreManagement;
using EvteTo.VimAutomation.ViCore.Types.V1.ErrorHandling;

namespace EvteTo.VimAutomation.ViCore.Cmdlets.Provider
{
   /// <summary>
   /// The datastores of datacenters and the files and folders of datastores, as the drives see them;
   /// a filter keeps the items whose names match it (with wildcards).
   /// </summary>
   internal static class DatastoreViewService
   {
      /// <summary>
      /// The file or folder of one of the types at the path in the datastore ("\folder\name"); null for
      /// none.
      /// </summary>
      public static VIObjectCoreInterop GetDatastoreItem(DatastoreInterop datastore, string itemRelativePath, DatastoreItemType[] itemTypes, string filter)
      {
         string[] parts = InventoryViewService.Parts(itemRelativePath);
         List<VIObjectCoreInterop> inFolder;
         try
         {
            inFolder = GetDatastoreChildItems(datastore, string.Join("/", parts.Take(parts.Length - 1)), false, false, filter);
         }
         catch (VimException e) when (e.ErrorId == "Core_VimService_FileNotFound")
         {
            return null;
         }
         return inFolder.FirstOrDefault(item => string.Equals(((DatastoreItem) item).Name, parts.LastOrDefault(), StringComparison.OrdinalIgnoreCase)
            && itemTypes.Contains(item is DatastoreFolder ? DatastoreItemType.Folder : DatastoreItemType.File));
      }

      /// <summary>
      /// The items in the datastore's folder of the path ("" for its top).
      /// </summary>
      public static List<VIObjectCoreInterop> GetDatastoreChildItems(DatastoreInterop datastore, string path, bool recurse, bool namesOnly, string filter)
      {
         return Filtered(datastore, ("[" + datastore.Name + "] " + path).TrimEnd(), recurse, filter);
      }

      public static List<VIObjectCoreInterop> GetDatastoreChildItems(DatastoreFolderInterop folder, bool recurse, bool namesOnly, string filter)
      {
         return Filtered(folder.Datastore, folder.Id, recurse, filter);
      }

      /// <summary>
      /// The datacenter's datastores of the name; all of them for null.
      /// </summary>
      public static List<DatastoreInterop> GetDatastore(DatacenterInterop datacenter, string name)
      {
         var names = name == null ? null : new[] { WildcardPattern.Escape(name) };
         return datacenter.Client.InventoryService.GetInventory(null, names, new[] { datacenter }, true).OfType<DatastoreInterop>().ToList();
      }

      public static bool IsDatastoreExists(VIAutomation client, string id)
      {
         using (new ErrorCallbackScope(new StandardErrorCallback().SetCollectedType(typeof(ManagedObjectNotFound))))
         {
            return client.InventoryService.GetInventory(new[] { id }, null, null, true).OfType<DatastoreInterop>().Any();
         }
      }

      private static List<VIObjectCoreInterop> Filtered(DatastoreInterop datastore, string datastorePath, bool recurse, string filter)
      {
         return datastore.Client.StorageService.GetDatastoreItems(datastore, datastorePath, recurse)
            .Where(item => InventoryViewService.IsMatch(((DatastoreItem) item).Name, filter)).ToList();
      }
   }
}
