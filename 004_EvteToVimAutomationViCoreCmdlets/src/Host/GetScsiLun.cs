/*
 * Two host storage cmdlets: Get-ScsiLun lists the LUNs of each host, and Get-ScsiLunPath lists the
 * paths of each LUN. Each hands its parameter's objects to the base as the object list, and DoWork
 * receives them as interop objects. DoWork asks each object's own client for its storage items and
 * writes them through the shared WriteAll, so a failure on one object is reported and the loop
 * moves on to the next.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Management.Automation;
using EvteTo.VimAutomation.Sdk.Interop.V1;
using EvteTo.VimAutomation.Sdk.Types.V1.ErrorHandling.VimException;
using EvteTo.VimAutomation.Sdk.Util10Ps.BaseCmdlet;
using EvteTo.VimAutomation.ViCore.Cmdlets.Commands.Framework.DefaultValue;
using EvteTo.VimAutomation.ViCore.Interop.V1.Host.Storage.Scsi;
using EvteTo.VimAutomation.ViCore.Interop.V1.Inventory;
using EvteTo.VimAutomation.ViCore.Interop.V1.Task;
using EvteTo.VimAutomation.ViCore.Types.V1;
using EvteTo.VimAutomation.ViCore.Types.V1.Host.Storage.Scsi;
using EvteTo.VimAutomation.ViCore.Util10Ps.Provider;
using BaseCmdlet = EvteTo.VimAutomation.ViCore.Util10Ps.BaseCmdlet.BaseCmdlet;
using VIAutomation = EvteTo.VimAutomation.ViCore.Interop.V1.VIAutomation;
using VIObjectCoreInterop = EvteTo.VimAutomation.ViCore.Interop.V1.VIObjectCoreInterop;
using VMHost = EvteTo.VimAutomation.ViCore.Types.V1.Inventory.VMHost;

namespace EvteTo.VimAutomation.ViCore.Cmdlets.Commands.Host
{
   /// <summary>
   /// <para type="synopsis">Gets the SCSI LUNs of hosts, with their multipath policies.</para>
   /// </summary>
   /// <example>
   ///   <para>PS> Get-ScsiLun -VMHost standin-host.local</para>
   /// </example>
   [Cmdlet(VerbsCommon.Get, "ScsiLun")]
   [OutputType(typeof(ScsiLun))]
   public class GetScsiLun : BaseCmdlet
   {
      /// <summary>
      /// Starts as the placeholder array, which marks VMHost as not given until the base settles it
      /// from the context.
      /// </summary>
      [Parameter(Position = 0, ValueFromPipeline = true)]
      [ObnArgumentTransformation(typeof(VMHost))]
      [VmHostContextParameter]
      [ViParameter(Mandatory = true)]
      [ValidateNotNullOrEmpty]
      public VMHost[] VMHost { get; set; } = DefaultVmHostValue.ArrayInstance;

      [Parameter]
      [ObnArgumentTransformation(typeof(VIServer), Critical = true)]
      public VIServer[] Server { get; set; }

      protected override void GetMoListFromCmdletParameter(out IList<Sdk.Interop.V1.VIObjectCoreInterop> moList, out string parameterName,
         out bool isServerParameterObnOnly)
      {
         // The null check matters only if VMHost is set to null in code; binding can't pass null
         // or empty here, because of ValidateNotNullOrEmpty.
         moList = VMHost?.Cast<Sdk.Interop.V1.VIObjectCoreInterop>().ToList();
         parameterName = "VMHost";
         isServerParameterObnOnly = true;
      }

      protected override List<TaskInterop> DoWork(VIAutomation client, List<VIObjectCoreInterop> moList)
      {
         // Cast requires every object to be a VMHostInterop by now and throws InvalidCastException
         // otherwise.
         foreach (var host in moList.Cast<VMHostInterop>())
         {
            // The lambda runs inside the try in WriteAll, so an error thrown by the call itself is
            // caught, as well as one raised while its results are enumerated.
            WriteAll(this, () => host.Client.StorageService.GetScsiLun(host));
         }
         // An empty task list; nothing here starts a task.
         return new List<TaskInterop>();
      }

      /// <summary>
      /// Writes the objects; an error of one host or LUN is written and the others go on.
      /// </summary>
      internal static void WriteAll(Cmdlet cmdlet, Func<IEnumerable<object>> objects)
      {
         try
         {
            // With enumerate true, each LUN or path is written as its own object, and results
            // written before a failure stay written.
            cmdlet.WriteObject(objects(), true);
         }
         catch (VimException e)
         {
            // Only VimException is caught; any other exception leaves WriteAll and ends the loop
            // in DoWork.
            CoreServiceFactory.CoreService.ErrorService.ProcessError(e);
         }
      }
   }

   /// <summary>
   /// <para type="synopsis">Gets the paths of SCSI LUNs.</para>
   /// </summary>
   /// <example>
   ///   <para>PS> Get-ScsiLun -VMHost standin-host.local | Get-ScsiLunPath</para>
   /// </example>
   [Cmdlet(VerbsCommon.Get, "ScsiLunPath")]
   [OutputType(typeof(ScsiLunPath))]
   public class GetScsiLunPath : BaseCmdlet
   {
      [Parameter(Position = 0, Mandatory = true, ValueFromPipeline = true)]
      [ValidateNotNullOrEmpty]
      public ScsiLun[] ScsiLun { get; set; }

      protected override void GetMoListFromCmdletParameter(out IList<Sdk.Interop.V1.VIObjectCoreInterop> moList, out string parameterName,
         out bool isServerParameterObnOnly)
      {
         // ScsiLun is mandatory and can't be empty, so no null check is needed here.
         moList = ScsiLun.Cast<Sdk.Interop.V1.VIObjectCoreInterop>().ToList();
         parameterName = "ScsiLun";
         isServerParameterObnOnly = false;
      }

      protected override List<TaskInterop> DoWork(VIAutomation client, List<VIObjectCoreInterop> moList)
      {
         foreach (var lun in moList.Cast<ScsiLunInterop>())
         {
            GetScsiLun.WriteAll(this, () => lun.Client.StorageService.GetScsiLunPath(lun));
         }
         return new List<TaskInterop>();
      }
   }
}
