using EvteTo.VimAutomation.Sdk.Types.V1;

namespace EvteTo.VimAutomation.ViCore.Types.V1.DatastoreManagement
{
   /// <summary>
   /// Where VMs are stored: a datastore or a datastore cluster.
   /// </summary>
   public interface StorageResource : VIObject
   {
   }
}
