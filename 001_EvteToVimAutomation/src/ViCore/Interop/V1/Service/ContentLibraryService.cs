using System.Collections.Generic;
using EvteTo.VimAutomation.ViCore.Interop.V1.ContentLibrary;

namespace EvteTo.VimAutomation.ViCore.Interop.V1.Service
{
   /// <summary>
   /// The content libraries of one connection and their items.
   /// </summary>
   public interface ContentLibraryService
   {
      /// <summary>
      /// Items by id; an id that names no item is reported through the error service as
      /// ManagedObjectNotFound and the stream goes on.
      /// </summary>
      IEnumerable<ContentLibraryItemInterop> GetContentLibraryItemStream(string[] id);

      /// <summary>
      /// The items of every library whose names match one of the names (with wildcards) and whose
      /// type is one of the item types; null names or types do not narrow.
      /// </summary>
      IEnumerable<ContentLibraryItemInterop> GetContentLibraryItemStream(string[] name, string[] itemType);
   }
}
