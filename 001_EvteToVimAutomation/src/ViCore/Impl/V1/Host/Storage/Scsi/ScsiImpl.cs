using System;
using EvteTo.VimAutomation.ViCore.Interop.V1.Host.Storage.Scsi;
using EvteTo.VimAutomation.ViCore.Interop.V1.Inventory;
using EvteTo.VimAutomation.ViCore.Types.V1.Host.Storage.Scsi;
using EvteTo.VimAutomation.ViCore.Types.V1.Inventory;

namespace EvteTo.VimAutomation.ViCore.Impl.V1.Host.Storage.Scsi
{
   /// <summary>
   /// A LUN of a host; its key on the host is its canonical name. The round-robin limits are null unless its policy is
   /// RoundRobin.
   /// </summary>
   public class ScsiLunImpl : HostObjectImpl<Vim.HostScsiLun>, ScsiLunInterop
   {
      public ScsiLunImpl(VMHostInterop host, Vim.HostScsiLun view) : base(host, view, "ScsiLun", view.CanonicalName)
      {
         VMHost = host;
      }

      public VMHost VMHost { get; }

      public string CanonicalName
      {
         get { return View.CanonicalName; }
      }

      public decimal CapacityGB
      {
         get { return View.CapacityMB / 1024m; }
      }

      public ScsiLunMultipathPolicy MultipathPolicy
      {
         get { return Enum.Parse<ScsiLunMultipathPolicy>(View.Policy.Policy); }
      }

      public int? CommandsToSwitchPath
      {
         get { return MultipathPolicy == ScsiLunMultipathPolicy.RoundRobin ? View.Policy.CommandsToSwitchPath : null; }
      }

      public int? BlocksToSwitchPath
      {
         get { return MultipathPolicy == ScsiLunMultipathPolicy.RoundRobin ? View.Policy.BlocksToSwitchPath : null; }
      }
   }

   /// <summary>
   /// A path of a LUN; its key on the LUN is its name.
   /// </summary>
   public class ScsiLunPathImpl : HostObjectImpl<Vim.HostMultipathPath>, ScsiLunPathInterop
   {
      private readonly ScsiLunImpl _lun;

      public ScsiLunPathImpl(ScsiLunImpl lun, Vim.HostMultipathPath view) : base(lun, view, "ScsiLunPath", view.Name)
      {
         _lun = lun;
      }

      public ScsiLun ScsiLun
      {
         get { return _lun; }
      }

      public ScsiLunPathState State
      {
         get { return Enum.Parse<ScsiLunPathState>(View.PathState, true); }
      }

      public bool Preferred
      {
         get { return _lun.MultipathPolicy == ScsiLunMultipathPolicy.Fixed && _lun.View.Policy.Prefer == Name; }
      }
   }
}
