using EvteTo.VimAutomation.Sdk.Types.V1;

namespace EvteTo.VimAutomation.ViCore.Types.V1.VirtualDevice
{
   /// <summary>
   /// A virtual device of a VM, a template or a snapshot (Parent). Its Id is the parent's Id and the
   /// device's key ("VirtualMachine-1/2000"); its Name is the device's label ("Hard disk 1").
   /// </summary>
   public interface VirtualDevice : VIObject
   {
      VIObject Parent { get; }
   }
}
