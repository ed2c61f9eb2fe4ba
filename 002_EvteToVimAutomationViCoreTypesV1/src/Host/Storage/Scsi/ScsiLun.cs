using EvteTo.VimAutomation.Sdk.Types.V1;
using EvteTo.VimAutomation.ViCore.Types.V1.Inventory;

namespace EvteTo.VimAutomation.ViCore.Types.V1.Host.Storage.Scsi
{
   /// <summary>
   /// How a LUN's I/O uses its paths: Fixed sends it through the preferred path, RoundRobin switches paths after a
   /// number of commands or blocks, MostRecentlyUsed keeps the path it last used.
   /// </summary>
   public enum ScsiLunMultipathPolicy
   {
      Fixed,
      MostRecentlyUsed,
      RoundRobin,
   }

   public enum ScsiLunPathState
   {
      Active,
      Standby,
      Disabled,
      Dead,
   }

   /// <summary>
   /// A SCSI LUN a host reaches; its name is its canonical name. The round-robin limits are 0 when they are off.
   /// </summary>
   public interface ScsiLun : VIObject
   {
      VMHost VMHost { get; }

      string CanonicalName { get; }

      decimal CapacityGB { get; }

      ScsiLunMultipathPolicy MultipathPolicy { get; }

      int? CommandsToSwitchPath { get; }

      int? BlocksToSwitchPath { get; }
   }

   /// <summary>
   /// A path from the host to a LUN; Preferred when the LUN's Fixed policy sends its I/O through it.
   /// </summary>
   public interface ScsiLunPath : VIObject
   {
      ScsiLun ScsiLun { get; }

      ScsiLunPathState State { get; }

      bool Preferred { get; }
   }
}
