using System.Collections.Generic;
using EvteTo.VimAutomation.Sdk.Util10;
using EvteTo.VimAutomation.Sdk.Util10.ErrorHandling;
using EvteTo.VimAutomation.ViCore.Interop.V1;
using EvteTo.VimAutomation.ViCore.Interop.V1.Inventory;
using EvteTo.VimAutomation.ViCore.Interop.V1.Tagging;
using EvteTo.VimAutomation.ViCore.Interop.V1.Task;
using EvteTo.VimAutomation.ViCore.Types.V1.ErrorHandling;

namespace EvteTo.VimAutomation.ViCore.Cmdlets.Commands
{
   /// <summary>
   /// Runs the datacenter query of Get-Datacenter on one connection and sends each datacenter found
   /// to the shared output sink.
   /// </summary>
   public class GetDatacenterWorker : ViCore.Util10Ps.BaseCmdlet.CmdletWorker
   {
      private readonly string[] _name;
      private readonly string[] _id;
      private readonly bool _noRecursion;

      public GetDatacenterWorker(ThreadSafeList outputSink, string connectionId, List<VIObjectCoreInterop> moList, string[] name, string[] id, bool noRecursion)
         : base(outputSink, connectionId, moList)
      {
         _name = name;
         _id = id;
         _noRecursion = noRecursion;
      }

      /// <summary>
      /// Ids, when given, are the whole query, and those not found are collected (the cmdlet reports
      /// them at its end); otherwise the objects of the command's parameters are the locations (folders)
      /// and the VMs, clusters and hosts the datacenters must hold.
      /// </summary>
      protected override List<TaskInterop> DoWork(List<VIObjectCoreInterop> moList)
      {
         if (!CommonUtil.IsEmpty(_id))
         {
            using (new ErrorCallbackScope(new StandardErrorCallback().SetCollectedType(typeof(ManagedObjectNotFound))))
            {
               foreach (var datacenter in Client.InventoryService.GetDatacenterStream(_id, null, null, true, null, null, null, null))
               {
                  WriteOutput(datacenter);
               }
            }
            return null;
         }

         var clusters = new List<ClusterInterop>();
         var hosts = new List<VMHostInterop>();
         var vms = new List<VirtualMachineInterop>();
         var containers = new List<VIContainerInterop>();
         var tags = new List<TagInterop>();
         // Clusters and hosts are containers too, so they are taken out first.
         CommonUtil.DispatchItemsByType(moList, clusters, hosts, vms, containers, tags);

         foreach (var datacenter in Client.InventoryService.GetDatacenterStream(null, _name, containers, !_noRecursion, vms, clusters, hosts, tags))
         {
            WriteOutput(datacenter);
         }
         return null;
      }
   }
}
