using System.Management.Automation;
using EvteTo.VimAutomation.ViCore.Types.V1.Host.VMStartPolicy;
using EvteTo.VimAutomation.ViCore.Util10Ps.BaseCmdlet;

namespace EvteTo.VimAutomation.ViCore.Cmdlets.Commands.Host
{
   /// <summary>
   /// The settings of a start policy that VMs share with their host's defaults; each ..Specified field
   /// tells whether its parameter was given.
   /// </summary>
   public abstract class VMStartPolicyBaseCmdlet : BaseCmdlet
   {
      protected int _startDelay;
      protected bool _startDelaySpecified;
      protected VmStopAction _stopAction;
      protected bool _stopActionSpecified;
      protected int _stopDelay;
      protected bool _stopDelaySpecified;
      protected bool _waitForHeartBeat;
      protected bool _waitForHeartBeatSpecified;

      /// <summary>
      /// Seconds between the start of the VM and the start of the next one.
      /// </summary>
      [Parameter]
      public int StartDelay
      {
         get { return _startDelay; }
         set
         {
            _startDelay = value;
            _startDelaySpecified = true;
         }
      }

      [Parameter]
      public VmStopAction StopAction
      {
         get { return _stopAction; }
         set
         {
            _stopAction = value;
            _stopActionSpecified = true;
         }
      }

      /// <summary>
      /// Seconds to wait for the stop action to end.
      /// </summary>
      [Parameter]
      public int StopDelay
      {
         get { return _stopDelay; }
         set
         {
            _stopDelay = value;
            _stopDelaySpecified = true;
         }
      }

      /// <summary>
      /// Whether the next VM starts as soon as the guest tools of this one answer, before the delay.
      /// </summary>
      [Parameter]
      public bool WaitForHeartBeat
      {
         get { return _waitForHeartBeat; }
         set
         {
            _waitForHeartBeat = value;
            _waitForHeartBeatSpecified = true;
         }
      }
   }
}
