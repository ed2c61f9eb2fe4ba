/*
 * Reads and changes VM start policies. Each policy is built from the VM's entry in its host's
 * automatic-start configuration together with the host's defaults. Policy is the single reader: it
 * checks the host state, finds the entry, and builds a default one when the VM has none.
 * SetVmStartPolicy edits that entry, sends it alone through the host's start manager, and then
 * reads the policy again.
 */
using System.Collections.Generic;
using System.Linq;
using EvteTo.VimAutomation.Sdk.Interop.V1;
using EvteTo.VimAutomation.Sdk.Types.V1.ErrorHandling.VimException;
using EvteTo.VimAutomation.Sdk.Util10;
using EvteTo.VimAutomation.ViCore.Impl.V1.Host;
using EvteTo.VimAutomation.ViCore.Interop.V1;
using EvteTo.VimAutomation.ViCore.Interop.V1.Host.VMStartPolicy;
using EvteTo.VimAutomation.ViCore.Interop.V1.Inventory;
using EvteTo.VimAutomation.ViCore.Interop.V1.Service;
using EvteTo.VimAutomation.ViCore.Types.V1.Host;
using EvteTo.VimAutomation.ViCore.Types.V1.Host.VMStartPolicy;
using EvteTo.VimAutomation.ViCore.Util10;

namespace EvteTo.VimAutomation.ViCore.Impl.V1.Service
{
   /// <summary>
   /// A VM's start policy is its entry in the automatic start of the host it runs on (none yet: the
   /// host's defaults, no start).
   /// </summary>
   internal partial class VmServiceImpl
   {
      public List<VMStartPolicyInterop> GetVmStartPolicy(IEnumerable<VirtualMachineInterop> vm, IEnumerable<VMHostInterop> vmHost)
      {
         var vms = vm?.ToList() ?? new List<VirtualMachineInterop>();
         // Hosts widen the list rather than narrow it. With no VMs given, or with hosts given, the
         // VMs running on those hosts are added next to any given; with no hosts, every VM is
         // added.
         if (vms.Count == 0 || !vmHost.IsEmpty())
         {
            var hosts = vmHost?.Select(host => ViewConverter.ToMoRef(host.Id)).ToList();
            vms.AddRange(Find<VirtualMachineInterop>(typeof(Vim.VirtualMachine), null, null, null, true)
               .Where(candidate => hosts.IsEmpty() || hosts.Contains(((Vim.VirtualMachine)GetView(candidate)).Runtime.Host)));
         }
         var policies = new List<VMStartPolicyInterop>();
         // Distinct drops a VM that was both given and found on a host.
         foreach (var machine in vms.Distinct())
         {
            try
            {
               policies.Add(Policy(machine));
            }
            catch (VimException e)
            {
               // A failure for one VM is reported through the error service, and the remaining VMs
               // are still read.
               CoreServiceFactory.CoreService.ErrorService.ProcessError(e);
            }
         }
         return policies;
      }

      public VMStartPolicyInterop SetVmStartPolicy(VMStartPolicyInterop startPolicy, VmStartAction? startAction, int? startOrder, bool unspecifiedStartOrder,
         int? startDelay, VmStopAction? stopAction, int? stopDelay, bool? waitForHeartBeat, bool inheritStopActionFromHost,
         bool inheritStopDelayFromHost, bool inheritWaitForHeartbeatFromHost, bool inheritStartDelayFromHost)
      {
         var current = Policy(((VMStartPolicyImpl)startPolicy).VM);
         var info = current.Info;
         // A null argument keeps the current value. Each inherit or unspecified flag overrides its
         // argument and writes -1 or the system-default text. For example, startDelay 30 gives 30,
         // but with inheritStartDelayFromHost set it gives -1.
         info.StartAction = startAction?.ToString() ?? info.StartAction;
         info.StartOrder = unspecifiedStartOrder ? -1 : startOrder ?? info.StartOrder;
         info.StartDelay = inheritStartDelayFromHost ? -1 : startDelay ?? info.StartDelay;
         info.StopAction = inheritStopActionFromHost ? VMStartPolicyImpl.SystemDefault : stopAction?.ToString() ?? info.StopAction;
         info.StopDelay = inheritStopDelayFromHost ? -1 : stopDelay ?? info.StopDelay;
         info.WaitForHeartbeat = inheritWaitForHeartbeatFromHost ? VMStartPolicyImpl.SystemDefault
            : waitForHeartBeat == null ? info.WaitForHeartbeat : waitForHeartBeat.Value ? "yes" : "no";
         var manager = GetView<Vim.HostAutoStartManager>(current.Manager);
         // Only this VM's power entry is sent to the host's start manager.
         Call(() => manager.ReconfigureAutostart(new Vim.HostAutoStartManagerConfig { PowerInfo = new[] { info } }));
         return Policy(current.VM);
      }

      private VMStartPolicyImpl Policy(VirtualMachineInterop vm)
      {
         var moRef = ViewConverter.ToMoRef(vm.Id);
         var host = (Vim.HostSystem)GetView(((Vim.VirtualMachine)GetView(moRef)).Runtime.Host);
         // The VM's host must be connected or in maintenance mode before its configuration is
         // read.
         SharedParameterHelper.VerifyVmHostState((VMHostInterop)ViewConverter.ToObject(Client, host), VMHostState.Connected, VMHostState.Maintenance);
         var manager = GetView<Vim.HostAutoStartManager>(host.ConfigManager.AutoStartManager);
         // The entry is matched by VM reference. A VM with none gets -1 for its order and delays,
         // no start action, and system-default stop and heartbeat.
         var info = manager.Config.PowerInfo.FirstOrDefault(p => p.Key.Equals(moRef)) ?? new Vim.AutoStartPowerInfo
         {
            Key = moRef, StartOrder = -1, StartDelay = -1, StopDelay = -1, StartAction = "none", StopAction = VMStartPolicyImpl.SystemDefault, WaitForHeartbeat = VMStartPolicyImpl.SystemDefault,
         };
         return new VMStartPolicyImpl(Client, vm, manager.MoRef, manager.Config.Defaults, info);
      }
   }
}
