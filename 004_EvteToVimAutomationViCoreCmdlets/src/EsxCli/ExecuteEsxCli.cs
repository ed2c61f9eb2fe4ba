/*
 * Gets, for each given host, its command-line object in one of two formats and writes it. The base
 * turns the VMHost parameter into the managed-object list through GetMoListFromCmdletParameter,
 * then calls DoWork with a connection's client and its hosts. DoWork picks the format once, asks
 * that client's EsxCliService for each host's object and writes the object the factory builds.
 */
using System.Collections.Generic;
using System.Linq;
using System.Management.Automation;
using EvteTo.VimAutomation.Sdk.Util10Ps.BaseCmdlet;
using EvteTo.VimAutomation.ViCore.Interop.V1;
using EvteTo.VimAutomation.ViCore.Interop.V1.Inventory;
using EvteTo.VimAutomation.ViCore.Interop.V1.Task;
using EvteTo.VimAutomation.ViCore.Types.V1.EsxCli;
using EvteTo.VimAutomation.ViCore.Types.V1.Inventory;
using BaseCmdlet = EvteTo.VimAutomation.ViCore.Util10Ps.BaseCmdlet.BaseCmdlet;
using SdkObject = EvteTo.VimAutomation.Sdk.Interop.V1.VIObjectCoreInterop;

namespace EvteTo.VimAutomation.ViCore.Cmdlets.Commands.EsxCli
{
   /// <summary>
   /// Gets the command line of hosts: for each host an object whose properties are the namespaces of
   /// the host's command tree, in the first format, or in the second one with -V2 (see
   /// EsxCliWrappingFactory).
   /// </summary>
   [Cmdlet(VerbsCommon.Get, "EsxCli", DefaultParameterSetName = ParameterSet_SCRIPT)]
   [OutputType(typeof(Types.V1.EsxCli.EsxCli))]
   public class ExecuteEsxCli : BaseCmdlet
   {
      private const string ParameterSet_SCRIPT = "Script";
      /// <summary>
      /// Only V2 belongs to this set, so naming -V2 in any form selects it; otherwise the default
      /// Script set applies.
      /// </summary>
      private const string ParameterSet_OBJECT = "Object";

      [Parameter(Mandatory = true, Position = 0, ValueFromPipeline = true)]
      [ObnArgumentTransformation(typeof(VMHost), Critical = true)]
      [ValidateNotNullOrEmpty]
      public VMHost[] VMHost { get; set; }

      [Parameter(ParameterSetName = ParameterSet_OBJECT)]
      public SwitchParameter V2 { get; set; }

      protected override void GetMoListFromCmdletParameter(out IList<SdkObject> moList, out string parameterName, out bool isServerParameterObnOnly)
      {
         // Cast throws if a host does not implement the SDK object interface.
         moList = VMHost.Cast<SdkObject>().ToList();
         parameterName = nameof(VMHost);
         isServerParameterObnOnly = false;
      }

      protected override List<TaskInterop> DoWork(VIAutomation client, List<VIObjectCoreInterop> moList)
      {
         // The format follows the parameter set, not the switch's value.
         var factory = EsxCliWrappingFactory.Create(ParameterSetName == ParameterSet_OBJECT ? EsxCliFormatVersion.V2 : EsxCliFormatVersion.V1);
         foreach (VMHostInterop vmHost in moList)
         {
            var esxCli = client.EsxCliService.GetEsxCli(vmHost);
            // The factory extends the object with its child elements as properties, one per
            // namespace.
            WriteObject(factory.ExtendObject(esxCli, esxCli.ChildElements));
         }
         return null;
      }
   }
}
