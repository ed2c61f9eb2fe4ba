/*
 * Gives the LUN and LUN path types each an interop view by joining them with VIObjectInterop.
 */
using EvteTo.VimAutomation.ViCore.Types.V1.Host.Storage.Scsi;

namespace EvteTo.VimAutomation.ViCore.Interop.V1.Host.Storage.Scsi
{
   public interface ScsiLunInterop : ScsiLun, VIObjectInterop
   {
   }

   public interface ScsiLunPathInterop : ScsiLunPath, VIObjectInterop
   {
   }
}
