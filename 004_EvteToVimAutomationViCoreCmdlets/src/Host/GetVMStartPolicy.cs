/*
 * Get-VMStartPolicy puts the given VMs and hosts in one object list, and DoWork splits it back by
 * type for a single start-policy call. When neither is given, the list is null and the call gets
 * null for both.
 */
using System.Collections.Generic;
using System.Linq;
using System.Management.Automation;
using EvteTo.VimAutomation.Sdk.Util10Ps.BaseCmdlet;
using EvteTo.VimAutomation.ViCore.Interop.V1;
using EvteTo.VimAutomation.ViCore.Interop.V1.Inventory;
using EvteTo.VimAutomation.ViCore.Interop.V1.Task;
using EvteTo.VimAutomation.ViCore.Types.V1.Host.VMStartPolicy;
using EvteTo.VimAutomation.ViCore.Types.V1.Inventory;
using BaseCmdlet = EvteTo.VimAutomation.ViCore.Util10Ps.BaseCmdlet.BaseCmdlet;

namespace EvteTo.VimAutomation.ViCore.Cmdlets.Commands.Host
{
   /// <summary>
   /// Writes the start policies of the given VMs and of the VMs on the given hosts; of all VMs when
   /// neither is given. For Set-VMStartPolicy.
   /// </summary>
   [Cmdlet(VerbsCommon.Get, "VMStartPolicy")]
   [OutputType(typeof(VMStartPolicy))]
   public class GetVMStartPolicy : BaseCmdlet
   {
      [ViParameter(Critical = true)]
      [ObnArgumentTransformation(typeof(VirtualMachine))]
      [Parameter(Position = 0, ValueFromPipeline = true)]
      public VirtualMachine[] VM { get; set; }

      [ViParameter(Critical = true)]
      [ObnArgumentTransformation(typeof(VMHost))]
      [Parameter(ValueFromPipeline = true)]
      public VMHost[] VMHost { get; set; }

      protected override void GetMoListFromCmdletParameter(out IList<EvteTo.VimAutomation.Sdk.Interop.V1.VIObjectCoreInterop> moList, out string parameterName,
         out bool isServerParameterObnOnly)
      {
         // VMs come first, then hosts; a null parameter counts as an empty array.
         var given = (VM ?? new VirtualMachine[0]).Cast<object>().Concat(VMHost ?? new VMHost[0]).ToList();
         // The list is null, not empty, when nothing was given, so the ?. in DoWork passes null
         // for both VMs and hosts.
         moList = given.Count == 0 ? null : given.Cast<EvteTo.VimAutomation.Sdk.Interop.V1.VIObjectCoreInterop>().ToList();
         // One name stands for the whole list, hosts included.
         parameterName = "VM";
         isServerParameterObnOnly = false;
      }

      protected override List<TaskInterop> DoWork(VIAutomation client, List<VIObjectCoreInterop> moList)
      {
         // OfType splits the mixed list, sending VMs to the first argument and hosts to the
         // second. Each start policy returned is written as its own object.
         WriteObject(client.VmService.GetVmStartPolicy(moList?.OfType<VirtualMachineInterop>(), moList?.OfType<VMHostInterop>()), true);
         return null;
      }
   }
}
