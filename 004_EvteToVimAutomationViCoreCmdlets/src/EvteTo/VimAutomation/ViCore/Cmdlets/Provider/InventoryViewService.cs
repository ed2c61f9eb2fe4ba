using System;
using System.Collections.Generic;
using System.Linq;
using System.Management.Automation;
using EvteTo.VimAutomation.ViCore.Impl.V1;
using EvteTo.VimAutomation.ViCore.Interop.V1;
using EvteTo.VimAutomation.ViCore.Interop.V1.Inventory;
using EvteTo.VimAutomation.ViCore.Util10;

namespace EvteTo.VimAutomation.ViCore.Cmdlets.Provider
{
   /// <summary>
   /// The inventory as the drives see it: folders that hold folders and datacenters, under the
   /// server's root folder, and the paths of the drives (levels joined by "\").
   /// </summary>
   internal static class InventoryViewService
   {
      private static readonly char[] Delimiters = { '\\', '/' };

      /// <summary>
      /// The path of the child under the parent's path; the child may be a path of its own, with "\" or
      /// "/" between its levels.
      /// </summary>
      public static string MakePath(string parentPath, string child)
      {
         string joined = string.Join("\\", Parts(parentPath + "\\" + child));
         return (parentPath ?? string.Empty).StartsWith("\\") ? "\\" + joined : joined;
      }

      /// <summary>
      /// The levels of a path.
      /// </summary>
      public static string[] Parts(string path)
      {
         return (path ?? string.Empty).Split(Delimiters, StringSplitOptions.RemoveEmptyEntries);
      }

      /// <summary>
      /// Whether the name matches the filter (with wildcards, in any case); every name matches no filter.
      /// </summary>
      public static bool IsMatch(string name, string filter)
      {
         return filter == null || WildcardPattern.Get(filter, WildcardOptions.IgnoreCase).IsMatch(name);
      }

      public static VIObjectInterop GetServerRootFolder(VIServerInterop server)
      {
         return ViewConverter.ToObject(server.Client, server.Client.VimClient.ServiceContent.RootFolder);
      }

      /// <summary>
      /// Follows the path down from the folder of the Uid through folders, as far as it names their
      /// children: the object reached (null when the path names no child of the folder) and, in
      /// remainingPath, the rest of the path.
      /// </summary>
      public static VIObjectCoreInterop GetDatastoreViewMo(string parentUid, string itemRelativePath, string parentPath, out string remainingPath)
      {
         var parent = new DispatchableUidWrapper(parentUid);
         VIObjectInterop item = parent.Client.InventoryService.GetInventory(new[] { parent.Id }, null, null, true).FirstOrDefault();
         string[] parts = Parts(itemRelativePath);
         int used = 0;
         for (; item is FolderInterop folder && used < parts.Length; used++)
         {
            item = GetMoChildList(new List<VIContainerInterop> { folder }, false)
               .FirstOrDefault(child => string.Equals(child.Name, parts[used], StringComparison.OrdinalIgnoreCase));
         }
         remainingPath = "\\" + string.Join("\\", parts.Skip(used));
         return used == 0 ? null : item;
      }

      /// <summary>
      /// The objects the containers hold (with what those hold, when recursive).
      /// </summary>
      public static List<VIObjectInterop> GetMoChildList(List<VIContainerInterop> containers, bool recursive)
      {
         return containers.SelectMany(container => container.Client.InventoryService.GetInventory(null, null, new[] { container }, recursive)).ToList();
      }
   }
}
