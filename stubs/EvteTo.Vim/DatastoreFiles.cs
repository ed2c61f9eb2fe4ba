// Stands in for the platform's datastore browser: the search of a datastore's folders by datastore path ("[datastore]
// folder/sub", "[datastore]" for its top) among the files of the datastore (datastoreFiles, VirtualDevices.cs), whose
// folders are the parts of the files' paths.
using System.Collections.Generic;
using System.Linq;

namespace EvteTo.Vim
{
   public partial class ServiceContent
   {
      // The folder that holds the server's datacenters and their folders.
      public ManagedObjectReference RootFolder { get; set; }
   }

   public partial class Datastore
   {
      // Every datastore, also one made later, has its browser, of the same id.
      public ManagedObjectReference Browser => new ManagedObjectReference("HostDatastoreBrowser", MoRef.Value);
   }

   public partial class HostDatastoreBrowser : ViewBase
   {
      public HostDatastoreBrowser(VimClient client, ManagedObjectReference moRef) : base(client, moRef)
      {
      }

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

   // A file of a folder: its name there.
   public partial class FileInfo : DynamicData
   {
      public string Path { get; set; }
   }

   public partial class FolderFileInfo : FileInfo
   {
   }

   public partial class StandInServer
   {
      internal HostDatastoreBrowserSearchResults[] SearchDatastore(ManagedObjectReference browserRef, string datastorePath, bool subFolders)
      {
         lock (this)
         {
            var datastore = (Datastore)Lookup(Ref("Datastore", browserRef.Value));
            var files = Files(datastore);
            var folders = new HashSet<string>(files.Keys.SelectMany(Parents)) { "" };
            var (name, path) = DatastorePath(datastorePath);
            string folder = path.Trim('/');
            if (name != datastore.Name || !folders.Contains(folder))
            {
               throw new VimFaultException("FileNotFound", $"The file or folder {datastorePath} was not found.");
            }
            return folders.Where(f => f == folder || (subFolders && (folder == "" || f.StartsWith(folder + "/"))))
               .OrderBy(f => f)
               .Select(f => new HostDatastoreBrowserSearchResults
               {
                  FolderPath = f == "" ? $"[{datastore.Name}]" : $"[{datastore.Name}] {f}",
                  File = folders.Where(sub => sub != "" && Parent(sub) == f).OrderBy(sub => sub).Select(sub => (FileInfo)new FolderFileInfo { Path = FileName(sub) })
                     .Concat(files.Where(file => Parent(file.Key) == f).OrderBy(file => file.Key).Select(file => new FileInfo { Path = FileName(file.Key) }))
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
