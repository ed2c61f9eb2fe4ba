using EvteTo.VimAutomation.Sdk.Types.V1;

namespace EvteTo.VimAutomation.ViCore.Types.V1.Host.VMStartPolicy
{
   /// <summary>
   /// How a VM starts and stops with its host. A setting the VM inherits from the host shows the
   /// host's value, with its Inherit...FromHost flag set; StartOrder is null when the VM has none.
   /// </summary>
   public interface VMStartPolicy : VIObjectCore
   {
      string VMId { get; }

      VmStartAction StartAction { get; }

      int? StartOrder { get; }

      int StartDelay { get; }

      bool InheritStartDelayFromHost { get; }

      VmStopAction StopAction { get; }

      bool InheritStopActionFromHost { get; }

      int StopDelay { get; }

      bool InheritStopDelayFromHost { get; }

      bool WaitForHeartBeat { get; }

      bool InheritWaitForHeartbeatFromHost { get; }
   }

   public enum VmStartAction
   {
      none,
      powerOn,
   }

   public enum VmStopAction
   {
      none,
      powerOff,
      suspend,
      guestShutdown,
   }
}
