using EvteTo.VimAutomation.ViCore.Interop.V1;
using EvteTo.VimAutomation.ViCore.Interop.V1.ContentLibrary;

namespace EvteTo.VimAutomation.ViCore.Impl.V1.ContentLibrary
{
   // The server's content libraries and their items, as they were when read.

   public class ContentLibraryImpl : VIObjectCoreImpl, ContentLibraryInterop
   {
      public ContentLibraryImpl(VIAutomation client, Vim.ContentLibrary view) : base(client, view.MoRef.ToString(), "ContentLibrary")
      {
         Name = view.Name;
      }

      public string Name { get; }

      public override string ToString()
      {
         return Name;
      }
   }

   /// <summary>
   /// Its library is read from the server when asked for; the server's item also names the template that
   /// a deploy of the item copies.
   /// </summary>
   public class ContentLibraryItemImpl : VIObjectCoreImpl, ContentLibraryItemInterop
   {
      private readonly Vim.ManagedObjectReference _library;

      public ContentLibraryItemImpl(VIAutomation client, Vim.ContentLibraryItem view) : base(client, view.MoRef.ToString(), "ContentLibraryItem")
      {
         Name = view.Name;
         ItemType = view.Type;
         _library = view.Library;
      }

      public string Name { get; }

      public string ItemType { get; }

      public Types.V1.ContentLibrary.ContentLibrary ContentLibrary
      {
         get
         {
            var client = ((VIObjectCoreInterop)this).Client;
            return (ContentLibraryInterop)ViewConverter.ToObject(client, _library);
         }
      }

      public override string ToString()
      {
         return Name;
      }
   }
}
