// Stands in for the platform's content library service: the libraries of a server and their items, read from the
// <contentLibrary> elements of its <server> in the inventory. A server's content library manager lists its
// libraries, a library its items; an item that packages a VM names the VM template whose configuration it carries.
using System.Linq;
using System.Xml.Linq;

namespace EvteTo.Vim
{
   public partial class ServiceContent
   {
      public ManagedObjectReference ContentLibraryManager { get; set; }
   }

   public partial class ContentLibraryManager : ViewBase
   {
      public ContentLibraryManager(VimClient client, ManagedObjectReference moRef) : base(client, moRef)
      {
      }

      public ManagedObjectReference[] Library { get; set; } = new ManagedObjectReference[0];
   }

   public partial class ContentLibrary : ViewBase
   {
      public ContentLibrary(VimClient client, ManagedObjectReference moRef) : base(client, moRef)
      {
      }

      public string Name { get; set; }

      public ManagedObjectReference[] Item { get; set; } = new ManagedObjectReference[0];
   }

   public partial class ContentLibraryItem : ViewBase
   {
      public ContentLibraryItem(VimClient client, ManagedObjectReference moRef) : base(client, moRef)
      {
      }

      public string Name { get; set; }

      // ovf, vm-template, iso or file.
      public string Type { get; set; }

      public ManagedObjectReference Library { get; set; }

      // The VM template whose configuration an ovf or vm-template item carries; null for other items.
      public ManagedObjectReference Template { get; set; }
   }

   public partial class StandInServer
   {
      private readonly ManagedObjectReference contentLibraryManager = new ManagedObjectReference("ContentLibraryManager", "ContentLibraryManager");

      // <contentLibrary id="..." name="..."> with <item id="..." name="..." type="..." template="vm id"/> elements.
      private void AddContentLibraries(XElement server)
      {
         var libraries = server.Elements("contentLibrary").Select(l =>
         {
            var library = new ContentLibrary(null, Ref("ContentLibrary", Text(l, "id"))) { Name = Text(l, "name") };
            library.Item = l.Elements("item").Select(i =>
            {
               var item = new ContentLibraryItem(null, Ref("ContentLibraryItem", Text(i, "id")))
               {
                  Name = Text(i, "name"),
                  Type = Text(i, "type"),
                  Library = library.MoRef,
                  Template = Text(i, "template") is string template ? Ref("VirtualMachine", template) : null,
               };
               Add(item);
               return item.MoRef;
            }).ToArray();
            Add(library);
            return library.MoRef;
         });
         Add(new ContentLibraryManager(null, contentLibraryManager) { Library = libraries.ToArray() });
      }
   }
}
