/*
 * Collects the objects whose SCSI controllers are to be fetched and hands the lookup to
 * GetScsiControllerWorker. GetMoListFromCmdletParameter first takes the VMs, templates, snapshots
 * and Id-derived parents that VirtualDeviceGetter supplies. It then adds the parents of any piped
 * hard disks and records those disks in _hardDiskList. CreateWorker later reads that list,
 * together with Name and Id, to build a worker for a connection id and its object list.
 * GetMoListFromCmdletParameter must therefore run before CreateWorker, and WriteOutput is how
 * results reach the pipeline.
 */
namespace EvteTo.VimAutomation.ViCore.Cmdlets.Commands.VirtualDevice {
   using System;
   using System.Collections;
   using System.Collections.Generic;
   using System.Linq;
   using System.Management.Automation;
   using EvteTo.VimAutomation;
   using EvteTo.VimAutomation.Sdk.Interop.V1;
   using EvteTo.VimAutomation.Sdk.Types.V1;
   using EvteTo.VimAutomation.Sdk.Types.V1.ErrorHandling;
   using EvteTo.VimAutomation.Sdk.Util10;
   using EvteTo.VimAutomation.Sdk.Util10.ErrorHandling;
   using EvteTo.VimAutomation.Sdk.Util10Ps;
   using EvteTo.VimAutomation.Sdk.Util10Ps.BaseCmdlet;
   using EvteTo.VimAutomation.ViCore.Interop.V1;
   using EvteTo.VimAutomation.ViCore.Interop.V1.Inventory;
   using EvteTo.VimAutomation.ViCore.Interop.V1.Task;
   using EvteTo.VimAutomation.ViCore.Interop.V1.VM;
   using EvteTo.VimAutomation.ViCore.Interop.V1.VirtualDevice;
   using EvteTo.VimAutomation.ViCore.Types.V1;
   using EvteTo.VimAutomation.ViCore.Types.V1.ErrorHandling;
   using EvteTo.VimAutomation.ViCore.Types.V1.Inventory;
   using EvteTo.VimAutomation.ViCore.Types.V1.VirtualDevice;
   using EvteTo.VimAutomation.ViCore.Util10;
   using EvteTo.VimAutomation.ViCore.Util10Ps;
   using EvteTo.VimAutomation.ViCore.Util10Ps.BaseCmdlet;
   using VIObjectCoreInterop = EvteTo.VimAutomation.ViCore.Interop.V1.VIObjectCoreInterop;
   using ExceptionHelper = EvteTo.VimAutomation.Sdk.Util10.ErrorHandling.ExceptionHelper;
   
   /// <summary>
   /// This cmdlet retrieves the SCSI controllers of virtual machines, templates, snapshots or hard disks.
   /// </summary>
   /// <remarks>
   /// This cmdlet corresponds to the Vim.VirtualDevice.ScsiController.
   /// </remarks>
   /// 
   /// <example>
   /// <code>Get-ScsiController -VM $vm</code>
   /// </example>
   [OutputTypeAttribute(typeof(ScsiController))]
   [Cmdlet(VerbsCommon.Get, "ScsiController",  ConfirmImpact = ConfirmImpact.None)]
   public class GetScsiController : VirtualDeviceGetter, ParallelConnectionExecutor
   {
      
      /// <summary>
      /// Backing store for the HardDisk parameter; it is read only in GetMoListFromCmdletParameter,
      /// where each disk is grouped under its parent object.
      /// </summary>
      private HardDisk[] _hardDisk;
      /// <summary>
      /// Disks whose parents were newly added to the dispatch list; it is rebuilt on each
      /// GetMoListFromCmdletParameter call and passed by reference to every worker CreateWorker
      /// makes.
      /// </summary>
      private List<HardDiskInterop> _hardDiskList = new List<HardDiskInterop>();
      
      /// <summary>
      /// Gets or sets the Id parameter.
      /// </summary>
      /// <value>
      /// The id.
      /// </value>
      [ValidateNotNullOrEmpty]
      [Parameter]
      public string[] Id {
         get
         {
            return this._id;
         }
         set
         {
            // The earlier value is kept so that GetParentsFromIds can resolve parents from both
            // the previous and the current Id arrays when Id is bound more than once.
            this._previousIdValue = this._id;
            this._id = value;
         }
      }
      
      /// <summary>
      /// Gets or sets the HardDisk parameter.
      /// </summary>
      /// <value>
      /// The harddisk.
      /// </value>
      [ValidateNotNullOrEmpty]
      [Parameter(ValueFromPipeline = true)]
      public HardDisk[] HardDisk
      {
         get
         {
            return this._hardDisk;
         }
         set
         {
            this._hardDisk = value;
         }
      }
      
      /// <summary>
      /// Gets or sets the Server parameter.
      /// </summary>
      /// <value>
      /// The server.
      /// </value>
      [Parameter]
      [ObnArgumentTransformation(typeof(VIServer), Critical = true)]
      public VIServer[] Server { get; set; }
      
      /// <summary>
      /// See base class.
      /// </summary>
      protected override void GetMoListFromCmdletParameter(out IList<EvteTo.VimAutomation.Sdk.Interop.V1.VIObjectCoreInterop> moList, out string parameterName, out bool isServerParameterObnOnly)
      {
         List<VIObjectCoreInterop> dispatchableMoList = this.GetDispatchableMoList();
         // Starting with a fresh list keeps disks from an earlier call from reaching the workers a
         // second time.
         this._hardDiskList = new List<HardDiskInterop>();
         if (this._hardDisk != null) {
            // Grouping by parent lets each parent be dispatched once however many of its disks
            // arrive; a disk already listed under its parent is skipped by the Contains check.
            var parentWithHardDiskMap = new Dictionary<VIObjectCoreInterop, List<HardDiskInterop>>();
            foreach (var hardDisk in this._hardDisk) {
               var hardDiskInt = (HardDiskInterop)hardDisk;
               try {
                  // The parent is converted to the ViCore interop type so it can be compared with,
                  // and added to, the entries of dispatchableMoList.
                  var parent = MoHelper.ConvertToVersion<VIObjectCoreInterop>(hardDiskInt.Parent);
                  if (!parentWithHardDiskMap.ContainsKey(parent)) {
                     parentWithHardDiskMap.Add(parent, new List<HardDiskInterop>(new HardDiskInterop[] {
                                    hardDiskInt}));
                  } else {
                     if (!parentWithHardDiskMap[parent].Contains(hardDiskInt)) {
                        parentWithHardDiskMap[parent].Add(hardDiskInt);
                     }
                  }
               } catch (NotAuthenticated ne) {
                  this._messageHelper.WriteNonTerminatingError(ne);
               }
               
            }
            
            // Only parents not already in the list are added with their disks, so disks whose
            // parent came from VM, Template, Snapshot or Id are left out of _hardDiskList.
            foreach (VIObjectCoreInterop parentMo in parentWithHardDiskMap.Keys) {
               if (!dispatchableMoList.Contains(parentMo)) {
                  dispatchableMoList.Add(parentMo);
                  this._hardDiskList.AddRange(parentWithHardDiskMap[parentMo]);
               }
               
            }
         }
         
         // Nothing to query: the error text lists the accepted parameters via
         // GetMandatoryParameterList, here "HardDisk, VirtualMachine, Template or Snapshot".
         if (dispatchableMoList.Count == 0) {
            throw ExceptionHelper.CreateClientSideException("Core_VirtualDeviceGetter_GetMoListFromCmdletParameter_InsufficientParameters", EvteTo.VimAutomation.Sdk.Types.V1.ErrorHandling.VimException.ErrorCategory.InvalidArgument, null, null, typeof(EvteTo.VimAutomation.Sdk.Types.V1.ErrorHandling.VimException.ViError), ResourceHelper.ResourceService, null, this.GetMandatoryParameterList());
         }
         
         moList = dispatchableMoList.ToArray();
         parameterName = "virtual device";
         isServerParameterObnOnly = true;
      }
      
      protected override string GetMandatoryParameterList()
      {
         // Prepends HardDisk to the base text, giving "HardDisk, VirtualMachine, Template or
         // Snapshot".
         return String.Concat("HardDisk, ", base.GetMandatoryParameterList());
      }
      
      protected override List<TaskInterop> DoWork(VIAutomation client, List<VIObjectCoreInterop> moList)
      {
         throw new System.NotImplementedException("The cmdlet logic is implemented in GetScsiControllerWorker class");
      }
      
      /// <summary>
      /// Creates a cmdlet worker instance.
      /// </summary>
      /// <param name="outputSink"> An output sink. </param>
      /// <param name="connectionId"> The connection id. </param>
      /// <param name="moList"> The virtual devices to be processed. </param>
      /// <returns> A new GetScsiControllerWorker instance. </returns>
      public EvteTo.VimAutomation.Sdk.Util10Ps.BaseCmdlet.CmdletWorker CreateWorker(ThreadSafeList outputSink, string connectionId, List<EvteTo.VimAutomation.Sdk.Interop.V1.VIObjectCoreInterop> moList)
      {
         // DowncastList converts the list to the ViCore interop type the worker expects; the
         // worker receives the same _hardDiskList instance, not a copy made here.
         return new GetScsiControllerWorker(outputSink, connectionId, EvteTo.VimAutomation.Sdk.Util10.CommonUtil.DowncastList<EvteTo.VimAutomation.Sdk.Interop.V1.VIObjectCoreInterop, EvteTo.VimAutomation.ViCore.Interop.V1.VIObjectCoreInterop>(moList), _hardDiskList, this.Name, this.Id);
      }
      
      /// <summary>
      /// Outputs the specified object.
      /// </summary>
      /// <param name="obj">The object to be outputted.</param>
      public void WriteOutput(object obj)
      {
         base.WriteObject(obj);
      }
   }
}
