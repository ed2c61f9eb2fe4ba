/*
 * Wraps the server's datastore and storage pod views as Datastore and DatastoreCluster objects;
 * VIObjectImpl gets the view and the type name, and these classes add nothing of their own.
 */
using EvteTo.VimAutomation.ViCore.Interop.V1;
using EvteTo.VimAutomation.ViCore.Interop.V1.DatastoreManagement;

namespace EvteTo.VimAutomation.ViCore.Impl.V1.DatastoreManagement
{
   public class DatastoreImpl : VIObjectImpl<Vim.Datastore>, DatastoreInterop
   {
      public DatastoreImpl(VIAutomation client, Vim.Datastore view) : base(client, view, "Datastore")
      {
      }
   }

   public class DatastoreClusterImpl : VIObjectImpl<Vim.StoragePod>, DatastoreClusterInterop
   {
      public DatastoreClusterImpl(VIAutomation client, Vim.StoragePod view) : base(client, view, "DatastoreCluster")
      {
      }
   }
}
