using System;
using System.Collections.Generic;
using System.Linq;
using System.Management.Automation;
using EvteTo.VimAutomation.ViCore.Interop.V1;

namespace EvteTo.VimAutomation.ViCore.Cmdlets.Provider
{
   /// <summary>
   /// A drive over the objects of a server: its root is an object (RootObject) and its paths name the
   /// objects under it, a level a part ("\Lab\datastore1\web01"). The provider asks the drive for the
   /// items of paths; a kind of drive says how a path goes on from an object (GetItem) and what an
   /// object holds (GetChildItems), by the paths of the items.
   /// </summary>
   public abstract class InventoryDriveInfo : PSDriveInfo
   {
      protected InventoryDriveInfo(string name, ProviderInfo provider, string root, string description, PSCredential credential,
         VIObjectCoreInterop rootObject)
         : base(name, provider, root, description, credential)
      {
         RootObject = rootObject;
      }

      public VIObjectCoreInterop RootObject { get; }

      public abstract bool IsItemContainer(string path);

      public abstract bool IsItemExists(string path);

      /// <summary>
      /// The object at the path: the root object, or what is found under it; null for none.
      /// </summary>
      public VIObjectCoreInterop GetItem(string path)
      {
         VIObjectCoreInterop root = GetRootItem(path, out string relativePath);
         return relativePath.Trim('\\') == string.Empty ? root : GetItem((VIObjectInterop) root, GetRootInventoryItemPath(), relativePath);
      }

      /// <summary>
      /// What the object at the path holds (with what that holds, when recursive), by path; with a
      /// filter, the items whose names match it (with wildcards).
      /// </summary>
      public List<KeyValuePair<string, VIObjectCoreInterop>> GetChildItems(string path, bool recurse, bool namesOnly, string filter)
      {
         var parent = new KeyValuePair<string, VIObjectCoreInterop>(path, GetItem(path));
         // A kind of drive may match names only in part (a datastore drive inside datastores): they are matched here.
         return GetFilteredChildItems(new List<KeyValuePair<string, VIObjectCoreInterop>> { parent }, recurse, namesOnly, filter)
            .Where(child => InventoryViewService.IsMatch(InventoryViewService.Parts(child.Key).Last(), filter)).ToList();
      }

      /// <summary>
      /// The object of the type at the path, or with searchUp the nearest one above it; null for none.
      /// </summary>
      public VIObjectCoreInterop GetContextItem(string path, Type type, bool searchUp)
      {
         VIObjectCoreInterop item = GetItem(path);
         int parentEnd = path.TrimEnd('\\', '/').LastIndexOfAny(new[] { '\\', '/' });
         if (type.IsInstanceOfType(item) || !searchUp || parentEnd < 0)
         {
            return type.IsInstanceOfType(item) ? item : null;
         }
         return GetContextItem(path.Substring(0, parentEnd), type, true);
      }

      /// <summary>
      /// The root object and the rest of the path under the drive's root ("\" for the root itself).
      /// </summary>
      protected VIObjectCoreInterop GetRootItem(string path, out string relativePath)
      {
         string underRoot = path.StartsWith(Root, StringComparison.OrdinalIgnoreCase) ? path.Substring(Root.Length) : path;
         relativePath = "\\" + underRoot.Replace('/', '\\').TrimStart('\\');
         return RootObject;
      }

      /// <summary>
      /// The path of the root object, which the paths of the objects under it start with.
      /// </summary>
      protected string GetRootInventoryItemPath()
      {
         return Root;
      }

      /// <summary>
      /// The object at the path relative to the parent object (at parentPath); null for none.
      /// </summary>
      protected abstract VIObjectCoreInterop GetItem(VIObjectInterop parent, string parentPath, string itemRelativePath);

      protected abstract List<KeyValuePair<string, VIObjectCoreInterop>> GetChildItems(
         List<KeyValuePair<string, VIObjectCoreInterop>> parentList, bool recurse, bool namesOnly);

      protected abstract List<KeyValuePair<string, VIObjectCoreInterop>> GetFilteredChildItems(
         List<KeyValuePair<string, VIObjectCoreInterop>> parentList, bool recurse, bool namesOnly, string filter);
   }
}
