using EvteTo.VimAutomation.ViCore.Interop.V1;
using EvteTo.VimAutomation.ViCore.Interop.V1.ContentLibrary;
using EvteTo.VimAutomation.ViCore.Types.V1.ContentLibrary;

namespace EvteTo.VimAutomation.ViCore.Impl.V1.ContentLibrary
{
   public class ContentLibraryImpl : VIObjectImpl<Vim.ContentLibrary>, ContentLibraryInterop
   {
      public ContentLibraryImpl(VIAutomation client, Vim.ContentLibrary view) : base(client, view, "ContentLibrary")
      {
      }

      public override string Name
      {
         get { return View.Name; }
      }
   }

   /// <summary>
   /// Its library is read from the server when asked for; the item's view also names the template that a
   /// deploy of the item copies.
   /// </summary>
   public class ContentLibraryItemImpl : VIObjectImpl<Vim.ContentLibraryItem>, ContentLibraryItemInterop
   {
      public ContentLibraryItemImpl(VIAutomation client, Vim.ContentLibraryItem view) : base(client, view, "ContentLibraryItem")
      {
      }

      public override string Name
      {
         get { return View.Name; }
      }

      public string ItemType
      {
         get { return View.Type; }
      }

      public Types.V1.ContentLibrary.ContentLibrary ContentLibrary
      {
         get
         {
            var client = ((VIObjectCoreInterop)this).Client;
            return (ContentLibraryInterop)ViewConverter.ToObject(client, Service.VimServiceBase.Call(() => client.VimClient.GetView(View.Library, null)));
         }
      }
   }
}
