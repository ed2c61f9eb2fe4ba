/*
 * Runs the SCSI controller query for one connection. It turns the dispatched parent objects into
 * their Uids and makes a single GetScsiController service call with the Id filter, the Name filter
 * and any hard-disk filter. Each result goes to the output sink, and VimException failures are
 * handed to the error service.
 */
namespace EvteTo.VimAutomation.ViCore.Cmdlets.Commands.VirtualDevice {
   using System.Collections.Generic;
   using System.Management.Automation;
   using EvteTo.VimAutomation;
   using EvteTo.VimAutomation.Sdk.Interop.V1;
   using EvteTo.VimAutomation.Sdk.Types.V1;
   using EvteTo.VimAutomation.Sdk.Types.V1.ErrorHandling;
   using EvteTo.VimAutomation.Sdk.Types.V1.ErrorHandling.VimException;
   using EvteTo.VimAutomation.Sdk.Util10;
   using EvteTo.VimAutomation.Sdk.Util10Ps;
   using EvteTo.VimAutomation.Sdk.Util10Ps.BaseCmdlet;
   using EvteTo.VimAutomation.ViCore.Interop.V1;
   using EvteTo.VimAutomation.ViCore.Interop.V1.Inventory;
   using EvteTo.VimAutomation.ViCore.Interop.V1.Task;
   using EvteTo.VimAutomation.ViCore.Interop.V1.VM;
   using EvteTo.VimAutomation.ViCore.Interop.V1.VirtualDevice;
   using EvteTo.VimAutomation.ViCore.Types.V1.ErrorHandling;
   using EvteTo.VimAutomation.ViCore.Types.V1.Inventory;
   using EvteTo.VimAutomation.ViCore.Types.V1.VirtualDevice;
   using EvteTo.VimAutomation.ViCore.Util10;
   using EvteTo.VimAutomation.ViCore.Util10Ps;
   using EvteTo.VimAutomation.ViCore.Util10Ps.BaseCmdlet;
   using VIObjectCoreInterop = EvteTo.VimAutomation.ViCore.Interop.V1.VIObjectCoreInterop;
   
   /// <summary>
   /// Implements BaseCmdlet.CmdletWorker.
   /// </summary>
   public class GetScsiControllerWorker : EvteTo.VimAutomation.ViCore.Util10Ps.BaseCmdlet.CmdletWorker
   {
      private readonly string[] _name;
      private readonly string[] _id;
      /// <summary>
      /// Disks collected by GetScsiController; when it is empty, no disk filter is sent.
      /// </summary>
      private readonly List<HardDiskInterop> _hardDiskList;
      
      /// <summary>
      /// Initializes a new instance of the <see cref="GetScsiControllerWorker"/> class.
      /// </summary>
      /// <param name="outputSink">The output sink.</param>
      /// <param name="connectionId">The connection id.</param>
      /// <param name="moList">The mo list.</param>
      public GetScsiControllerWorker(ThreadSafeList outputSink, string connectionId, List<VIObjectCoreInterop> moList, List<HardDiskInterop> hardDiskList, string[] name, string[] id) : 
              base(outputSink, connectionId, moList)
      {
         this._hardDiskList = hardDiskList;
         this._id = id;
         this._name = name;
      }
      
      /// <summary>
      /// See base class.
      /// </summary>
      protected override List<TaskInterop> DoWork(List<VIObjectCoreInterop> moList)
      {
         // Transform list of managed objects to list of managed objects IDs.
         var moIds = new List<string>();
         // Each object is treated as a VIObjectInterop to read its Uid, so the service receives
         // one Uid per parent in moList order.
         foreach (VIObjectInterop parentMo in moList) {
            moIds.Add(parentMo.Uid);
         }
         
         try {
            // An empty disk list is sent as null; for example, a run with only -VM gives Count 0,
            // so the service filters by parents, Id and Name alone.
            var result = this.Client.VirtualDeviceService.GetScsiController(moIds, this._id, this._hardDiskList.Count > 0 ? this._hardDiskList : null, null, this._name);
            foreach (VirtualDeviceInterop output in result) {
               this.WriteOutput(output);
            }
            
         } catch (VimException e) {
            // The error is processed here and not rethrown, so the call still returns normally.
            CoreServiceFactory.CoreService.ErrorService.ProcessError(e);
         }
         
         // A get produces no tasks, so nothing is returned to wait on.
         return null;
      }
   }
}
