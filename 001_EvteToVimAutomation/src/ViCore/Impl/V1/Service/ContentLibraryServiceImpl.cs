/*
 * Lists content library items in two ways. By id it uses the base search over all item views. By
 * name and type it walks the server's library manager, then every library, then that library's
 * items, converting each view to an item object before it filters.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using EvteTo.VimAutomation.Sdk.Util10;
using EvteTo.VimAutomation.ViCore.Interop.V1;
using EvteTo.VimAutomation.ViCore.Interop.V1.ContentLibrary;
using EvteTo.VimAutomation.ViCore.Interop.V1.Service;

namespace EvteTo.VimAutomation.ViCore.Impl.V1.Service
{
   internal class ContentLibraryServiceImpl : VimServiceBase, ContentLibraryService
   {
      public ContentLibraryServiceImpl(VIAutomation client) : base(client)
      {
      }

      public IEnumerable<ContentLibraryItemInterop> GetContentLibraryItemStream(string[] id)
      {
         // No name or location is given, and the search is recursive, so only the ids narrow the
         // result.
         return Find<ContentLibraryItemInterop>(typeof(Vim.ContentLibraryItem), id, null, null, true);
      }

      public IEnumerable<ContentLibraryItemInterop> GetContentLibraryItemStream(string[] name, string[] itemType)
      {
         // Only the manager is fetched here; the libraries and items are read lazily, while the
         // caller enumerates the result.
         var manager = (Vim.ContentLibraryManager)TryGetView(Client.VimClient.ServiceContent.ContentLibraryManager);
         var items = manager.Library.SelectMany(library => ((Vim.ContentLibrary)TryGetView(library)).Item)
            .Select(item => (ContentLibraryItemInterop)ViewConverter.ToObject(Client, TryGetView(item)));
         // Names are filtered first and then types; an empty type list keeps every item, and types
         // compare without regard to case.
         return Named(items, name).Where(item => itemType.IsEmpty() || itemType.Contains(item.ItemType, StringComparer.OrdinalIgnoreCase));
      }
   }
}
