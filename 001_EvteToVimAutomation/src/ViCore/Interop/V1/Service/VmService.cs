using System.Collections.Generic;
using EvteTo.VimAutomation.ViCore.Interop.V1.Host.VMStartPolicy;
using EvteTo.VimAutomation.ViCore.Interop.V1.Inventory;
using EvteTo.VimAutomation.ViCore.Types.V1.Host.VMStartPolicy;

namespace EvteTo.VimAutomation.ViCore.Interop.V1.Service
{
   /// <summary>
   /// The VMs of one connection.
   /// </summary>
   public interface VmService
   {
      /// <summary>
      /// The start policies of the VMs and of the VMs on the hosts; of all VMs when neither is given.
      /// </summary>
      List<VMStartPolicyInterop> GetVmStartPolicy(IEnumerable<VirtualMachineInterop> vm, IEnumerable<VMHostInterop> vmHost);

      /// <summary>
      /// Changes the settings given (null: unchanged); an inherit flag makes the VM take the host's
      /// setting. Returns the policy as it is then.
      /// </summary>
      VMStartPolicyInterop SetVmStartPolicy(VMStartPolicyInterop startPolicy, VmStartAction? startAction, int? startOrder, bool unspecifiedStartOrder,
         int? startDelay, VmStopAction? stopAction, int? stopDelay, bool? waitForHeartBeat, bool inheritStopActionFromHost,
         bool inheritStopDelayFromHost, bool inheritWaitForHeartbeatFromHost, bool inheritStartDelayFromHost);
   }
}
