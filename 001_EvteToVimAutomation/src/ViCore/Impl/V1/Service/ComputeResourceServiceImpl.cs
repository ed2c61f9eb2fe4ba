/*
 * Answers cluster questions from the cluster's view as a compute resource.
 */
using EvteTo.VimAutomation.ViCore.Interop.V1;
using EvteTo.VimAutomation.ViCore.Interop.V1.Inventory;
using EvteTo.VimAutomation.ViCore.Interop.V1.Service;

namespace EvteTo.VimAutomation.ViCore.Impl.V1.Service
{
   internal class ComputeResourceServiceImpl : VimServiceBase, ComputeResourceService
   {
      public ComputeResourceServiceImpl(VIAutomation client) : base(client)
      {
      }

      public bool ClusterContainsVmHosts(ClusterInterop cluster)
      {
         // True when the cluster lists at least one host; a cluster with an empty host list gives
         // false.
         return ((Vim.ComputeResource)GetView(cluster)).Host.Length > 0;
      }
   }
}
