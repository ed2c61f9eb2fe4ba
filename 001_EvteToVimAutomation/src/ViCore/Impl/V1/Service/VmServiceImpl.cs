using System.Collections.Generic;
using EvteTo.VimAutomation.ViCore.Impl.V1.VM;
using EvteTo.VimAutomation.ViCore.Interop.V1;
using EvteTo.VimAutomation.ViCore.Interop.V1.Inventory;
using EvteTo.VimAutomation.ViCore.Interop.V1.Service;
using EvteTo.VimAutomation.ViCore.Interop.V1.VM;

namespace EvteTo.VimAutomation.ViCore.Impl.V1.Service
{
   internal class VmServiceImpl : VimServiceBase, VmService
   {
      public VmServiceImpl(VIAutomation client) : base(client)
      {
      }

      public IEnumerable<VMQuestionInterop> GetVMQuestion(IEnumerable<VirtualMachineInterop> vm)
      {
         foreach (var machine in vm ?? Find<VirtualMachineInterop>(typeof(Vim.VirtualMachine), null, null, null, true))
         {
            var question = ((Vim.VirtualMachine)GetView(machine)).Runtime.Question;
            if (question != null)
            {
               yield return new VMQuestionImpl(machine, question);
            }
         }
      }
   }
}
