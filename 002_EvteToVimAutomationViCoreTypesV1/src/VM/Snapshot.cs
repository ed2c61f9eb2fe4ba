using EvteTo.VimAutomation.Sdk.Types.V1;

namespace EvteTo.VimAutomation.ViCore.Types.V1.VM
{
   /// <summary>
   /// A snapshot of a VM: the VM's configuration (and disks) as they were when it was taken.
   /// </summary>
   public interface Snapshot : VIObject
   {
   }
}
