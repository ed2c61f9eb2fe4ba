using EvteTo.VimAutomation.Sdk.Types.V1;

namespace EvteTo.VimAutomation.ViCore.Types.V1.Inventory
{
   /// <summary>
   /// A virtual machine.
   /// </summary>
   public interface VirtualMachine : VIObject
   {
   }
}
