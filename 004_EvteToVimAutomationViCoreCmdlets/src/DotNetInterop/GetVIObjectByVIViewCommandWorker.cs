using System.Collections.Generic;
using System.Linq;
using EvteTo.Vim;
using EvteTo.VimAutomation.Sdk.Util10;
using EvteTo.VimAutomation.ViCore.Impl.V1.Service;
using EvteTo.VimAutomation.ViCore.Interop.V1;
using EvteTo.VimAutomation.ViCore.Interop.V1.Task;
using EvteTo.VimAutomation.ViCore.Util10Ps.BaseCmdlet;

namespace EvteTo.VimAutomation.ViCore.Cmdlets.Commands.DotNetInterop
{
   /// <summary>
   /// The module's objects of one connection for the views (the uid wrappers of their ids), or else for
   /// the managed object references (one of no type read as Get-View -Id reads a bare value): the server
   /// for its service instance, the inventory object for an entity. An id the server does not hold is
   /// reported and the others go on.
   /// </summary>
   public class GetVIObjectByVIViewCommandWorker : CmdletWorker
   {
      private const string SERVICE_INSTANCE_ID = "ServiceInstance-ServiceInstance";
      private readonly ManagedObjectReference[] _moRefs;

      public GetVIObjectByVIViewCommandWorker(ThreadSafeList outputSink, string connectionId, List<VIObjectCoreInterop> moList,
         ManagedObjectReference[] moRefs) : base(outputSink, connectionId, moList)
      {
         _moRefs = moRefs;
      }

      protected override List<TaskInterop> DoWork(List<VIObjectCoreInterop> moList)
      {
         var ids = moList?.Select(mo => mo.Id) ?? _moRefs?.Select(moRef => MoServiceImpl.ToMoRef(moRef.ToString()).ToString()) ?? Enumerable.Empty<string>();
         foreach (var id in ids)
         {
            WriteOutput(id == SERVICE_INSTANCE_ID ? Client.Server : (object)Client.InventoryService.GetInventory(new[] { id }, null, null, true), true);
         }
         return null;
      }
   }
}
