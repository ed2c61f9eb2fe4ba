// Stands in for the platform's datastore browser: the files of each datastore, read from the <file path="folder/name"
// sizeGB="..."/> elements of its <datastore> in the inventory (the folders of a datastore are the parts of its files'
// paths), and the search of a datastore's folders by datastore path ("[datastore] folder/sub", "[datastore]" for its top).
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using System.Xml.Linq;

namespace EvteTo.Vim
{
   public partial class ServiceContent
   {
      // The folder every stand-in server reads its inventory into (ReadInventory).
      public ManagedObjectReference RootFolder { get; set; } = new ManagedObjectReference("Folder", "group-d1");
   }

   public partial class Datastore
   {
      public ManagedObjectReference Browser { get; set; }
   }

   public partial class HostDatastoreBrowser : ViewBase
   {
      public HostDatastoreBrowser(VimClient client, ManagedObjectReference moRef) : base(client, moRef)
      {
      }

      internal ManagedObjectReference Datastore { get; set; }

      // One result per folder searched (the folder of the path, and with subFolders every folder under it): the files
      // and folders it holds.
      public HostDatastoreBrowserSearchResults[] SearchDatastore(string datastorePath, bool subFolders)
      {
         return Client.LoggedIn().SearchDatastore(MoRef, datastorePath, subFolders);
      }
   }

   public partial class HostDatastoreBrowserSearchResults : DynamicData
   {
      public string FolderPath { get; set; }
      public FileInfo[] File { get; set; }
   }

   // A file of a folder (Path is its name there; on the server, its path in the datastore).
   public partial class FileInfo : DynamicData
   {
      public string Path { get; set; }
      public long FileSize { get; set; }
   }

   public partial class FolderFileInfo : FileInfo
   {
   }

   public partial class StandInServer
   {
      private readonly Dictionary<ManagedObjectReference, List<FileInfo>> datastoreFiles = new Dictionary<ManagedObjectReference, List<FileInfo>>();

      private void AddDatastoreBrowsers(XElement server)
      {
         foreach (var d in server.Descendants("datastore"))
         {
            var datastore = (Datastore)Lookup(Ref("Datastore", Text(d, "id")));
            var browser = new HostDatastoreBrowser(null, Ref("HostDatastoreBrowser", "browser-" + datastore.MoRef.Value)) { Datastore = datastore.MoRef };
            datastore.Browser = browser.MoRef;
            Add(browser);
            datastoreFiles[datastore.MoRef] = d.Elements("file").Select(f => new FileInfo { Path = Text(f, "path"), FileSize = Bytes(f, "sizeGB") }).ToList();
         }
      }

      internal HostDatastoreBrowserSearchResults[] SearchDatastore(ManagedObjectReference browserRef, string datastorePath, bool subFolders)
      {
         lock (this)
         {
            var datastore = (Datastore)Lookup(((HostDatastoreBrowser)Lookup(browserRef)).Datastore);
            var files = datastoreFiles[datastore.MoRef];
            var folders = new HashSet<string>(files.SelectMany(file => Parents(file.Path))) { "" };
            var path = Regex.Match(datastorePath ?? "", @"^\[(.*)\]\s*(.*)$");
            string folder = path.Groups[2].Value.Trim('/');
            if (!path.Success || path.Groups[1].Value != datastore.Name || !folders.Contains(folder))
            {
               throw new VimFaultException("FileNotFound", $"The file or folder {datastorePath} was not found.");
            }
            return folders.Where(f => f == folder || (subFolders && (folder == "" || f.StartsWith(folder + "/"))))
               .OrderBy(f => f)
               .Select(f => new HostDatastoreBrowserSearchResults
               {
                  FolderPath = f == "" ? $"[{datastore.Name}]" : $"[{datastore.Name}] {f}",
                  File = folders.Where(sub => sub != "" && Parent(sub) == f).Select(sub => (FileInfo)new FolderFileInfo { Path = FileName(sub) })
                     .Concat(files.Where(file => Parent(file.Path) == f).Select(file => new FileInfo { Path = FileName(file.Path), FileSize = file.FileSize }))
                     .ToArray(),
               }).ToArray();
         }
      }

      // The folders a path is in, nearest first, without the top ("").
      private static IEnumerable<string> Parents(string path)
      {
         for (var parent = Parent(path); parent != ""; parent = Parent(parent))
         {
            yield return parent;
         }
      }

      private static string Parent(string path) => path.Contains("/") ? path.Substring(0, path.LastIndexOf('/')) : "";

      private static string FileName(string path) => path.Substring(path.LastIndexOf('/') + 1);
   }
}
