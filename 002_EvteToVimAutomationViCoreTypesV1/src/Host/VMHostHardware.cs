using EvteTo.VimAutomation.Sdk.Types.V1;

namespace EvteTo.VimAutomation.ViCore.Types.V1.Host
{
   /// <summary>
   /// The hardware record of a host, as the host itself reports it; Id and Name are the host's.
   /// </summary>
   public interface VMHostHardware : VIObject
   {
      string Manufacturer { get; }

      string Model { get; }

      string SerialNumber { get; }

      string BiosVersion { get; }

      string CpuModel { get; }

      int CpuCount { get; }

      int CpuCoreCountTotal { get; }
   }
}
