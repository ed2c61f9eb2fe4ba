/*
 * Finds and moves datastore clusters and datastores, and lists datastore contents. Datastore
 * clusters come from a search of storage pod views or, for non-container objects, from the parents
 * of the object's datastores. A move targets a folder: a datacenter is replaced by its datastore
 * folder. Contents come from the datastore's browser, where each entry becomes a folder object or
 * a file object.
 */
using System.Collections.Generic;
using System.Linq;
using EvteTo.VimAutomation.Sdk.Types.V1.ErrorHandling.VimException;
using EvteTo.VimAutomation.Sdk.Util10.ErrorHandling;
using EvteTo.VimAutomation.ViCore.Cmdlets.Commands;
using EvteTo.VimAutomation.ViCore.Impl.V1.Task;
using EvteTo.VimAutomation.ViCore.Impl.V1.DatastoreManagement;
using EvteTo.VimAutomation.ViCore.Interop.V1;
using EvteTo.VimAutomation.ViCore.Interop.V1.DatastoreManagement;
using EvteTo.VimAutomation.ViCore.Interop.V1.Inventory;
using EvteTo.VimAutomation.ViCore.Interop.V1.Service;
using EvteTo.VimAutomation.ViCore.Interop.V1.Task;

namespace EvteTo.VimAutomation.ViCore.Impl.V1.Service
{
   internal partial class StorageServiceImpl : VimServiceBase, StorageService
   {
      public StorageServiceImpl(VIAutomation client) : base(client)
      {
      }

      public IEnumerable<DatastoreClusterInterop> GetDatastoreClusterStream(string[] id, string[] name)
      {
         return Find<DatastoreClusterInterop>(typeof(Vim.StoragePod), id, name, null, true);
      }

      public IEnumerable<DatastoreClusterInterop> GetDatastoreClusterStream(VIObjectInterop[] relatedObject, string[] name)
      {
         if (relatedObject == null)
         {
            // With no related objects, every datastore cluster is searched by name alone.
            return GetDatastoreClusterStream((string[])null, name);
         }
         // A container is searched recursively for storage pods; any other object yields the
         // parents of its datastores, which are then filtered by name.
         return relatedObject.SelectMany(related => related is VIContainerInterop
            ? Find<DatastoreClusterInterop>(typeof(Vim.StoragePod), null, name, new[] { related }, true)
            : Named(ToObjects<DatastoreClusterInterop>(DatastoresOf(related).Select(datastore => GetView(datastore).Parent)), name));
      }

      public TaskInterop MoveDatastore(DatastoreInterop datastore, VIObjectInterop destination)
      {
         // A destination from another client connection is treated the same as one that is not
         // found.
         var target = destination.Client == Client ? TryGetView(ViewConverter.ToMoRef(destination.Id)) : null;
         if (target == null)
         {
            throw ExceptionHelper.CreateClientSideException("Core_StorageService_MoveDatastore_DestinationNotFound", ErrorCategory.ObjectNotFound,
               destination, null, typeof(DestinationNotFoundException), ResourceHelper.ResourceService, null, destination.Name, Client.Server.Name);
         }
         // A datacenter target is replaced by its datastore folder; any other target is taken as a
         // folder.
         var folder = target is Vim.Datacenter datacenter ? (Vim.Folder)GetView(datacenter.DatastoreFolder) : (Vim.Folder)target;
         // The move is started as a server task, and the task is returned without waiting for it
         // to finish.
         return new TaskImpl(Client, Call(() => folder.MoveIntoFolder_Task(new[] { ViewConverter.ToMoRef(datastore.Id) })));
      }

      public IEnumerable<VIObjectCoreInterop> GetDatastoreItems(DatastoreInterop datastore, string datastorePath, bool recursive)
      {
         // The browser is built from the datastore view's browser reference on the same client
         // connection.
         var browser = new Vim.HostDatastoreBrowser(Client.VimClient, ((Vim.Datastore)GetView(datastore)).Browser);
         // Each search result is a folder with its files; folder entries become folder objects
         // tied to the datastore, and every other entry becomes a file object.
         return Call(() => browser.SearchDatastore(datastorePath, recursive)).SelectMany(folder => folder.File.Select(file => file is Vim.FolderFileInfo
            ? new DatastoreFolderImpl(Client, datastore, folder.FolderPath, file.Path)
            : (VIObjectCoreInterop)new DatastoreFileImpl(Client, folder.FolderPath, file.Path)));
      }

      /// <summary>
      /// A VM's or template's datastores, or the datastore itself.
      /// </summary>
      private IEnumerable<Vim.ManagedObjectReference> DatastoresOf(VIObjectInterop related)
      {
         var view = GetView(related);
         // Any view that is not a VM stands for itself, as its own single reference.
         return view is Vim.VirtualMachine vm ? vm.Datastore : new[] { view.MoRef };
      }
   }
}
