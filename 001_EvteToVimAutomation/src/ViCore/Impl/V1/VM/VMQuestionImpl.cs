using System.Linq;
using EvteTo.VimAutomation.ViCore.Interop.V1.Inventory;
using EvteTo.VimAutomation.ViCore.Interop.V1.VM;
using EvteTo.VimAutomation.ViCore.Types.V1.Inventory;

namespace EvteTo.VimAutomation.ViCore.Impl.V1.VM
{
   /// <summary>
   /// The pending question of a virtual machine as the server gave it; its options are the labels of
   /// the choices.
   /// </summary>
   public class VMQuestionImpl : VMQuestionInterop
   {
      public VMQuestionImpl(VirtualMachineInterop vm, Vim.VirtualMachineQuestionInfo question)
      {
         VM = vm;
         Id = question.Id;
         Text = question.Text;
         Options = question.Choice.ChoiceInfo.Select(choice => choice.Label).ToArray();
      }

      public string Id { get; }

      public string Text { get; }

      public VirtualMachine VM { get; }

      public string[] Options { get; }
   }
}
