using EvteTo.VimAutomation.ViCore.Types.V1.VM;

namespace EvteTo.VimAutomation.ViCore.Interop.V1.VM
{
   // The inside views of what belongs to a virtual machine.

   public interface VMQuestionInterop : VMQuestion
   {
   }
}
