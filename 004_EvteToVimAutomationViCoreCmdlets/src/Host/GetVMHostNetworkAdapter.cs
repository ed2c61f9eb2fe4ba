/*
 * Get-VMHostNetworkAdapter runs per connection. The hosts, switches and port groups go to the base
 * as one object list. As a ParallelConnectionExecutor, the cmdlet builds a
 * GetVMHostNetworkAdapterWorker for each connection with that connection's objects, the switch
 * flags and the filters. The workers send their adapters back through WriteOutput. At the end,
 * names and ids that matched nothing written are reported. DoWork returns null and does nothing;
 * the workers do the work.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Management.Automation;
using EvteTo.VimAutomation.Sdk.Types.V1;
using EvteTo.VimAutomation.Sdk.Util10;
using EvteTo.VimAutomation.Sdk.Util10Ps.BaseCmdlet;
using EvteTo.VimAutomation.ViCore.Interop.V1.Host.Networking;
using EvteTo.VimAutomation.ViCore.Interop.V1.Task;
using EvteTo.VimAutomation.ViCore.Types.V1;
using EvteTo.VimAutomation.ViCore.Types.V1.Host.Networking;
using EvteTo.VimAutomation.ViCore.Types.V1.Host.Networking.Nic;
using BaseCmdlet = EvteTo.VimAutomation.ViCore.Util10Ps.BaseCmdlet.BaseCmdlet;
using VIAutomation = EvteTo.VimAutomation.ViCore.Interop.V1.VIAutomation;
using VIObjectCoreInterop = EvteTo.VimAutomation.ViCore.Interop.V1.VIObjectCoreInterop;
using VMHost = EvteTo.VimAutomation.ViCore.Types.V1.Inventory.VMHost;

namespace EvteTo.VimAutomation.ViCore.Cmdlets.Commands.Host
{
   /// <summary>
   /// <para type="synopsis">Gets the network adapters of hosts: physical, VMkernel and console NICs.</para>
   /// <para type="description">Without Physical, VMKernel or Console it gets all three kinds; with a switch or port
   /// group only the adapters on it. GetVMHostNetworkAdapterWorker does the work on each server.</para>
   /// </summary>
   /// <example>
   ///   <para>PS> Get-VMHostNetworkAdapter -VMHost standin-host.local -VMKernel</para>
   /// </example>
   [Cmdlet(VerbsCommon.Get, "VMHostNetworkAdapter")]
   [OutputType(typeof(HostNic))]
   public class GetVMHostNetworkAdapter : BaseCmdlet, ParallelConnectionExecutor
   {
      [Parameter(ValueFromPipeline = true)]
      [ObnArgumentTransformation(typeof(VMHost))]
      [ValidateNotNullOrEmpty]
      public VMHost[] VMHost { get; set; }

      [Parameter]
      [ObnArgumentTransformation(typeof(VirtualSwitchBase))]
      [ValidateNotNullOrEmpty]
      public VirtualSwitchBase[] VirtualSwitch { get; set; }

      [Parameter]
      [ObnArgumentTransformation(typeof(VirtualPortGroupBase))]
      [ValidateNotNullOrEmpty]
      public VirtualPortGroupBase[] PortGroup { get; set; }

      [Parameter]
      public SwitchParameter Physical { get; set; }

      [Parameter]
      public SwitchParameter VMKernel { get; set; }

      [Parameter]
      public SwitchParameter Console { get; set; }

      [Parameter(Position = 0)]
      [ValidateNotNullOrEmpty]
      public string[] Name { get; set; }

      [Parameter]
      [ValidateNotNullOrEmpty]
      public string[] Id { get; set; }

      [Parameter]
      [ObnArgumentTransformation(typeof(VIServer), Critical = true)]
      public VIServer[] Server { get; set; }

      public GetVMHostNetworkAdapter()
      {
         // The worker reads the host of an id given as a Uid.
         _uidDispatchHelper.SimplifyIds = false;
      }

      /// <summary>
      /// The hosts, switches and port groups, so that each server's worker gets its own.
      /// </summary>
      protected override void GetMoListFromCmdletParameter(out IList<Sdk.Interop.V1.VIObjectCoreInterop> moList, out string parameterName,
         out bool isServerParameterObnOnly)
      {
         // Null arrays, for parameters not given, are skipped; the rest are joined with hosts
         // first, then switches, then port groups. For example, two hosts and one switch give a
         // list of three.
         moList = new object[][] { VMHost, VirtualSwitch, PortGroup }.Where(objects => objects != null).SelectMany(objects => objects)
            .Cast<Sdk.Interop.V1.VIObjectCoreInterop>().ToList();
         // One name stands for the whole list, though the list may also hold switches and port
         // groups.
         parameterName = "VMHost";
         isServerParameterObnOnly = false;
      }

      protected override List<TaskInterop> DoWork(VIAutomation client, List<VIObjectCoreInterop> moList)
      {
         return null;
      }

      public CmdletWorker CreateWorker(ThreadSafeList outputSink, string connectionId, List<Sdk.Interop.V1.VIObjectCoreInterop> moList)
      {
         // The base's list is per connection, but PortGroup holds the port groups of all servers,
         // so only those whose Uid has this connection's DN are kept. The result is null when
         // PortGroup was not given.
         var portGroups = PortGroup?.Cast<VirtualPortGroupBaseInterop>().Where(pg => DistinguishedName.GetConnectionDn(pg.Uid) == connectionId).ToList();
         // The flag is true when a switch or port group was given, so the worker keeps only
         // adapters on them even when this connection has none of the given port groups. Name and
         // Id go unchanged to every worker.
         return new GetVMHostNetworkAdapterWorker(outputSink, connectionId, moList.DowncastList<Sdk.Interop.V1.VIObjectCoreInterop, VIObjectCoreInterop>(),
            Physical, VMKernel, Console, Name, VirtualSwitch != null || PortGroup != null, portGroups, Id);
      }

      public void WriteOutput(object obj)
      {
         // Writes one object per call, without enumerating it.
         WriteObject(obj);
      }

      protected override void EndProcessingErrorHandled()
      {
         // This runs after all workers have finished. Name values that matched no written adapter
         // are reported, and Id values are checked against the Id property.
         _outputHelper.ReportErrorIfNotFound(Name);
         _outputHelper.ReportErrorIfNotFound(Id, typeof(VIObject).GetProperty(nameof(VIObject.Id)));
         base.EndProcessingErrorHandled();
      }
   }
}
