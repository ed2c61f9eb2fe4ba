/*
 * Get-VMHostService takes the hosts of VMHost, or the host of the context when none is given. They
 * reach DoWork with a client, and a single call on that client's service gets the services of
 * every host in the list.
 */
using System;
using System.Collections.Generic;
using System.Management.Automation;
using EvteTo.VimAutomation.Sdk.Util10;
using EvteTo.VimAutomation.Sdk.Util10Ps.BaseCmdlet;
using EvteTo.VimAutomation.ViCore.Cmdlets.Commands.Framework.DefaultValue;
using EvteTo.VimAutomation.ViCore.Interop.V1;
using EvteTo.VimAutomation.ViCore.Interop.V1.Inventory;
using EvteTo.VimAutomation.ViCore.Interop.V1.Task;
using EvteTo.VimAutomation.ViCore.Types.V1.Host;
using EvteTo.VimAutomation.ViCore.Types.V1.Inventory;
using EvteTo.VimAutomation.ViCore.Util10Ps.Provider;
using BaseCmdlet = EvteTo.VimAutomation.ViCore.Util10Ps.BaseCmdlet.BaseCmdlet;

namespace EvteTo.VimAutomation.ViCore.Cmdlets.Commands.Host
{
   /// <summary>
   /// Writes the services of each given host (the host of the context when none is given), for
   /// Start-VMHostService and Stop-VMHostService.
   /// </summary>
   [Cmdlet(VerbsCommon.Get, "VMHostService")]
   [OutputType(typeof(HostService))]
   public class GetVMHostService : BaseCmdlet
   {
      /// <summary>
      /// Starts as the placeholder array, so that an omitted VMHost can be replaced by the host of
      /// the context.
      /// </summary>
      [VmHostContextParameter]
      [ViParameter(Mandatory = true)]
      [ObnArgumentTransformation(typeof(VMHost))]
      [Parameter(Position = 0, ValueFromPipeline = true)]
      [ValidateNotNullOrEmpty]
      public VMHost[] VMHost { get; set; } = DefaultVmHostValue.ArrayInstance;

      protected override void GetMoListFromCmdletParameter(out IList<EvteTo.VimAutomation.Sdk.Interop.V1.VIObjectCoreInterop> moList, out string parameterName,
         out bool isServerParameterObnOnly)
      {
         moList = MoHelper.ConvertToVersion<EvteTo.VimAutomation.Sdk.Interop.V1.VIObjectCoreInterop>(VMHost);
         parameterName = "VMHost";
         isServerParameterObnOnly = false;
      }

      protected override List<TaskInterop> DoWork(VIAutomation client, List<VIObjectCoreInterop> moList)
      {
         // DowncastList turns the list into host objects for the service. With enumerate true,
         // each service in the result is written as its own object. Null is returned because no
         // task is started.
         WriteObject(client.SystemManagementService.GetVMHostService(moList.DowncastList<VIObjectCoreInterop, VMHostInterop>()), true);
         return null;
      }
   }
}
