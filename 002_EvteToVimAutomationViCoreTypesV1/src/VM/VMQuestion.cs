using EvteTo.VimAutomation.ViCore.Types.V1.Inventory;

namespace EvteTo.VimAutomation.ViCore.Types.V1.VM
{
   /// <summary>
   /// A question a virtual machine waits on before it goes on, with the answers it offers.
   /// </summary>
   public interface VMQuestion
   {
      string Id { get; }

      string Text { get; }

      VirtualMachine VM { get; }

      string[] Options { get; }
   }
}
