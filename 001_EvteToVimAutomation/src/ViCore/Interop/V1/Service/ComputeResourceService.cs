using EvteTo.VimAutomation.ViCore.Interop.V1.Inventory;

namespace EvteTo.VimAutomation.ViCore.Interop.V1.Service
{
   /// <summary>
   /// The clusters and standalone hosts (compute resources) of one connection.
   /// </summary>
   public interface ComputeResourceService
   {
      bool ClusterContainsVmHosts(ClusterInterop cluster);
   }
}
