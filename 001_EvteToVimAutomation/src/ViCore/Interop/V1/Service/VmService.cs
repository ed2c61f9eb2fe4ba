using System.Collections.Generic;
using EvteTo.VimAutomation.ViCore.Interop.V1.Inventory;
using EvteTo.VimAutomation.ViCore.Interop.V1.VM;

namespace EvteTo.VimAutomation.ViCore.Interop.V1.Service
{
   /// <summary>
   /// The virtual machines of one connection.
   /// </summary>
   public interface VmService
   {
      /// <summary>
      /// The questions the VMs wait on (every VM of the connection when null).
      /// </summary>
      IEnumerable<VMQuestionInterop> GetVMQuestion(IEnumerable<VirtualMachineInterop> vm);
   }
}
