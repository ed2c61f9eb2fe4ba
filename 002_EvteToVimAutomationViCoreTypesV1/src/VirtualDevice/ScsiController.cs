namespace EvteTo.VimAutomation.ViCore.Types.V1.VirtualDevice
{
   /// <summary>
   /// A virtual SCSI controller; the hard disks of its bus hang on it.
   /// </summary>
   public interface ScsiController : VirtualDevice
   {
      ScsiControllerType Type { get; }

      int BusNumber { get; }
   }

   public enum ScsiControllerType
   {
      Unknown,
      ParaVirtual,
      VirtualBusLogic,
      VirtualLsiLogic,
      VirtualLsiLogicSAS,
   }
}
