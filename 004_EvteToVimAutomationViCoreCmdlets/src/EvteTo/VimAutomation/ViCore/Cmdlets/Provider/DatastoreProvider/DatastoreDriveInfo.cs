/*
 * Maps provider paths on an inventory drive to datastores and to the files and folders inside
 * them. Lookup starts at the root item for the path and resolves one level at a time. Server
 * parents switch to their root folder, inventory containers are resolved through the inventory
 * view service, and a datacenter's first segment names a datastore. The rest of the path is then
 * searched inside that datastore. Child listing turns each level into path/object pairs and, when
 * recursing, queues inventory containers for another pass. Datastore lookups under a datacenter
 * reuse one cached datastore and its path, held in static fields that every drive instance shares
 * and that are rechecked against the server before reuse.
 */
using System;
using System.Collections.Generic;
using System.Management.Automation;
using System.Text.RegularExpressions;

using EvteTo.VimAutomation.Sdk.Types.V1;
using EvteTo.VimAutomation.Sdk.Util10;
using EvteTo.VimAutomation.ViCore.Interop.V1;
using EvteTo.VimAutomation.ViCore.Interop.V1.DatastoreManagement;
using EvteTo.VimAutomation.ViCore.Interop.V1.Inventory;
using EvteTo.VimAutomation.ViCore.Types.V1.DatastoreManagement;

namespace EvteTo.VimAutomation.ViCore.Cmdlets.Provider.DatastoreProvider
{
   public partial class DatastoreDriveInfo : InventoryDriveInfo
   {
      /// <summary>
      /// Separates provider path segments, while DatastorePathDelimiter separates segments inside a
      /// datastore folder path, so listed paths can mix both.
      /// </summary>
      public const char PSPathDelimiter = '\\';
      public const char DatastorePathDelimiter = '/';

      public DatastoreDriveInfo(
         string name,
         ProviderInfo provider,
         string root,
         string description,
         PSCredential credential,
         VIObjectCoreInterop rootObject)
         : base(name, provider, root, description, credential, rootObject)
      {
      }

      /// <summary>
      /// Splits a provider path into its datastore and the path inside it. Both outputs stay null
      /// and empty when the path is empty, has no root item, or names only the root, meaning the
      /// relative path is empty or only backslashes.
      /// </summary>
      public void GetDatastorePathFromPSPath(string path, out DatastoreInterop datastore, out string datastorePath)
      {
         datastore = null;
         datastorePath = string.Empty;

         if (!string.IsNullOrEmpty(path))
         {
            string relativePath;
            VIObjectCoreInterop rootItem = GetRootItem(path, out relativePath);

            if (rootItem != null && !string.IsNullOrEmpty(relativePath.TrimEnd(PSPathDelimiter)))
            {
               datastore = GetDatastoreFromPath(rootItem, GetRootInventoryItemPath(), relativePath, out datastorePath);
            }
         }
      }

      /// <summary>
      /// The root counts as a container. Below it, the datastore search is limited to folder items,
      /// and a DatastoreFile result is still rejected by the final check.
      /// </summary>
      public override bool IsItemContainer(string path)
      {
         string relativePath;
         VIObjectCoreInterop item = GetRootItem(path, out relativePath);

         if (item != null && !string.IsNullOrEmpty(relativePath.TrimEnd(PSPathDelimiter)))
         {
            item = GetItem(
               (VIObjectInterop) item,
               GetRootInventoryItemPath(),
               relativePath,
               new DatastoreItemType[] { DatastoreItemType.Folder });
         }

         return item != null && !(item is DatastoreFile);
      }

      public override bool IsItemExists(string path)
      {
         string relativePath;
         VIObjectCoreInterop item = GetRootItem(path, out relativePath);

         if (item != null && !string.IsNullOrEmpty(relativePath.TrimEnd(PSPathDelimiter)))
         {
            // Any exception from the lookup is treated as the item not existing, so callers get
            // false instead of an error.
            try
            {
               item = GetItem((VIObjectInterop) item, GetRootInventoryItemPath(), relativePath);
            }
            catch
            {
               item = null;
            }
         }

         return item != null;
      }

      /// <summary>
      /// Searches datastores for every item type the enum defines, unlike IsItemContainer, which
      /// asks only for folders.
      /// </summary>
      protected override VIObjectCoreInterop GetItem(VIObjectInterop parent, string parentPath, string itemRelativePath)
      {
         return GetItem(
            parent,
            parentPath,
            itemRelativePath,
            (DatastoreItemType[]) Enum.GetValues(typeof(DatastoreItemType)));
      }

      /// <summary>
      /// Resolves itemRelativePath below parent one level at a time, recursing with the shorter
      /// remaining path and a parent path extended by the resolved name. It returns null when a
      /// datacenter has no datastore by that name.
      /// </summary>
      private VIObjectCoreInterop GetItem(
         VIObjectInterop parent,
         string parentPath,
         string itemRelativePath,
         DatastoreItemType[] datastoreItemType)
      {
         VIObjectCoreInterop item = null;

         if (parent is DatastoreInterop)
         {
            item = DatastoreViewService.GetDatastoreItem(
               (DatastoreInterop) parent, itemRelativePath, datastoreItemType, null);
         }
         else if (parent is DatacenterInterop)
         {
            // Example: "\ds1\dir\a.txt" trims to "ds1\dir\a.txt" and splits into ["ds1", "dir",
            // "a.txt"]. Split always returns at least one element, so pathParts[0] is safe.
            string trimmedPath = itemRelativePath.TrimStart(PSPathDelimiter);
            string[] pathParts = trimmedPath.Split(PSPathDelimiter);

            DatastoreInterop datastore = TryGetDatastoreFromCache((DatacenterInterop) parent, parentPath, pathParts[0]);
            if (datastore != null)
            {
               item = datastore;
               // The remaining segments are rejoined, giving "\dir\a.txt" in the example. A path
               // of just "\ds1" becomes "\", so the datastore itself is returned without a further
               // search.
               itemRelativePath = PSPathDelimiter +
                  string.Join(PSPathDelimiter.ToString(), pathParts, 1, pathParts.Length - 1);

               if (itemRelativePath != PSPathDelimiter.ToString())
               {
                  item = GetItem(
                     datastore,
                     InventoryViewService.MakePath(parentPath, datastore.Name),
                     itemRelativePath,
                     datastoreItemType);
               }
            }
         }
         else
         {
            if (parent is VIServerInterop)
            {
               // Server parents are replaced by their root folder so the inventory lookup runs
               // from there.
               parent = InventoryViewService.GetServerRootFolder((VIServerInterop) parent);
            }

            // The out argument overwrites itemRelativePath with the path still to resolve. The
            // recursion below continues only when that remainder is non-empty and not a lone
            // backslash.
            item = InventoryViewService.GetDatastoreViewMo(parent.Uid, itemRelativePath, parentPath, out itemRelativePath);

            if (item != null && !string.IsNullOrEmpty(itemRelativePath) && itemRelativePath != "\\")
            {
               item = GetItem(
                  (VIObjectInterop) item,
                  InventoryViewService.MakePath(parentPath, ((VIObjectInterop) item).Name),
                  itemRelativePath,
                  datastoreItemType);
            }
         }

         return item;
      }

      protected override List<KeyValuePair<string, VIObjectCoreInterop>> GetChildItems(
         List<KeyValuePair<string, VIObjectCoreInterop>> parentList,
         bool recurse,
         bool namesOnly)
      {
         // Unfiltered listing is the filtered listing with a null filter.
         return GetFilteredChildItems(parentList, recurse, namesOnly, null);
      }

      protected override List<KeyValuePair<string, VIObjectCoreInterop>> GetFilteredChildItems(
         List<KeyValuePair<string, VIObjectCoreInterop>> parentList,
         bool recurse,
         bool namesOnly,
         string filter)
      {
         List<KeyValuePair<string, VIObjectCoreInterop>> result = new List<KeyValuePair<string, VIObjectCoreInterop>>();
         // Inventory children found at this level are collected here and listed in one further
         // pass after every parent is processed.
         List<KeyValuePair<string, VIObjectCoreInterop>> containersToRecurse = new List<KeyValuePair<string, VIObjectCoreInterop>>();

         foreach (KeyValuePair<string, VIObjectCoreInterop> parent in parentList)
         {
            List<VIContainerInterop> containers = new List<VIContainerInterop>();
            List<VIObjectCoreInterop> children = null;

            // Datastore folders and datastores are listed by the datastore service, which receives
            // recurse, namesOnly and filter. Datacenters yield their datastores and other
            // containers their inventory children, both without the filter. Parents of any other
            // type add nothing.
            if (parent.Value is DatastoreFolder)
            {
               children = DatastoreViewService.GetDatastoreChildItems(
                  (DatastoreFolderInterop) parent.Value, recurse, namesOnly, filter);
            }
            else if (parent.Value is Datastore)
            {
               children = DatastoreViewService.GetDatastoreChildItems(
                  (DatastoreInterop) parent.Value, "", recurse, namesOnly, filter);
            }
            else if (parent.Value is DatacenterInterop)
            {
               children = CommonUtil.UpcastList<DatastoreInterop, VIObjectCoreInterop>(
                  DatastoreViewService.GetDatastore((DatacenterInterop) parent.Value, null));
            }
            else if (parent.Value is VIContainerInterop)
            {
               containers.Add((VIContainerInterop) parent.Value);
               children = CommonUtil.UpcastList<VIObjectInterop, VIObjectCoreInterop>(
                  InventoryViewService.GetMoChildList(containers, false));
            }

            // Strips the datastore path of the parent from a datastore folder path, a leading
            // "[name] " for a datastore; "[ds1] dir/sub" becomes "dir/sub", and "sub" under "[ds1] dir".
            Regex datastoreNamePrefix = new Regex(parent.Value is DatastoreFolder ? "^" + Regex.Escape(parent.Value.Id) + "/?" : "\\[.*]\\s*", RegexOptions.Compiled);

            if (children != null)
            {
               foreach (VIObjectCoreInterop child in children)
               {
                  string childName = child is VIObject ? ((VIObject) child).Name : ((DatastoreItem) child).Name;

                  string childParentPath;
                  // Under recursion, a datastore item's folder path minus the prefix is inserted
                  // between the parent key and the name. Example: key "vi\ds1" with FolderPath
                  // "[ds1] dir/sub" gives "vi\ds1\dir/sub", keeping the datastore separator.
                  if (child is DatastoreItem && recurse)
                  {
                     childParentPath = string.Format(
                        "{0}{1}{2}",
                        parent.Key,
                        PSPathDelimiter,
                        datastoreNamePrefix.Replace(((DatastoreItem) child).FolderPath, string.Empty));
                  }
                  else
                  {
                     childParentPath = parent.Key;
                  }

                  string childPath = InventoryViewService.MakePath(childParentPath, childName);
                  result.Add(new KeyValuePair<string, VIObjectCoreInterop>(childPath, child));

                  // Datastore items are not queued because their listing already received recurse.
                  // Only inventory objects go on to the next level.
                  if (recurse && !(child is DatastoreItem))
                  {
                     containersToRecurse.Add(new KeyValuePair<string, VIObjectCoreInterop>(childPath, child));
                  }
               }
            }
         }

         if (containersToRecurse.Count > 0)
         {
            // Deeper levels go through GetChildItems, so they are listed with a null filter.
            // Recursion stops when a level queues no inventory objects.
            result.AddRange(GetChildItems(containersToRecurse, recurse, namesOnly));
         }

         return result;
      }

      /// <summary>
      /// Reuses the cached datastore when the full provider path and connection both match and the
      /// server still reports it. Otherwise it queries the datacenter by name, caches the first
      /// match, and clears the cache on a miss.
      /// </summary>
      private DatastoreInterop TryGetDatastoreFromCache(DatacenterInterop parent, string parentPath, string datastoreName)
      {
         DatastoreInterop datastore = null;

         // The cache key joins drive root, parent path and datastore name, so the same datastore
         // name under another datacenter or drive misses the cache.
         string datastorePSPath = InventoryViewService.MakePath(base.Root, parentPath);
         datastorePSPath = InventoryViewService.MakePath(datastorePSPath, datastoreName);

         if (_currentDatastorePSPath.Equals(datastorePSPath) &&
             _currentDatastore != null &&
             parent.Client.ConnectionId == _currentDatastore.Client.ConnectionId)
         {
            datastore = _currentDatastore;

            // A datastore the server no longer reports is dropped together with its key, so the
            // lookup below runs fresh.
            if (datastore != null && !DatastoreViewService.IsDatastoreExists(parent.Client, datastore.Id))
            {
               datastore = null;
               _currentDatastorePSPath = string.Empty;
               _currentDatastore = null;
            }
         }

         if (datastore == null)
         {
            List<DatastoreInterop> datastores = DatastoreViewService.GetDatastore(parent, datastoreName);
            if (datastores.Count > 0)
            {
               datastore = datastores[0];
               _currentDatastorePSPath = datastorePSPath;
               _currentDatastore = datastore;
            }
            else
            {
               _currentDatastorePSPath = string.Empty;
               _currentDatastore = null;
            }
         }

         return datastore;
      }

      /// <summary>
      /// Static, so every drive instance shares one cached datastore and key. The connection id
      /// check stops a datastore from one connection being reused for another.
      /// </summary>
      private static DatastoreInterop _currentDatastore = null;
      private static string _currentDatastorePSPath = string.Empty;
   }
}
