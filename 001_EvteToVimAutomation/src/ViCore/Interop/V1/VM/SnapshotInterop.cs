/*
 * Gives a snapshot the inside view of a named server object.
 */
using EvteTo.VimAutomation.ViCore.Types.V1.VM;

namespace EvteTo.VimAutomation.ViCore.Interop.V1.VM
{
   public interface SnapshotInterop : Snapshot, VIObjectInterop
   {
   }
}
