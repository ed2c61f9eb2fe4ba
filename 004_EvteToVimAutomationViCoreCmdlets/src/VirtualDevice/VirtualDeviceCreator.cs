using System;
using System.Collections.Generic;
using System.Linq;
using System.Management.Automation;
using EvteTo.VimAutomation.Sdk.Types.V1;
using EvteTo.VimAutomation.Sdk.Util10;
using EvteTo.VimAutomation.Sdk.Util10Ps.BaseCmdlet;
using EvteTo.VimAutomation.ViCore.Cmdlets.Resources;
using EvteTo.VimAutomation.ViCore.Types.V1.Inventory;
using SdkObject = EvteTo.VimAutomation.Sdk.Interop.V1.VIObjectCoreInterop;

namespace EvteTo.VimAutomation.ViCore.Cmdlets.Commands.VirtualDevice
{
   /// <summary>
   /// The base of the commands that add a device to each of their VMs (VM, by object or name): the new
   /// devices, the results of the VMs' reconfigurations, are what the command writes.
   /// </summary>
   public abstract class VirtualDeviceCreator : EvteTo.VimAutomation.ViCore.Util10Ps.BaseCmdlet.BaseCmdlet
   {
      [Parameter(Mandatory = true, ValueFromPipeline = true)]
      [ValidateNotNullOrEmpty]
      [ObnArgumentTransformation(typeof(VirtualMachine))]
      public VirtualMachine[] VM { get; set; }

      [Parameter]
      public SwitchParameter RunAsync { get; set; }

      protected override bool ShouldRunAsync
      {
         get { return RunAsync; }
      }

      /// <summary>
      /// The command's name, which the messages about the devices it adds give.
      /// </summary>
      protected abstract string CmdletName { get; }

      protected override Type[] AffectedObjectTypes
      {
         get { return new[] { typeof(Types.V1.VirtualDevice.VirtualDevice) }; }
      }

      protected override void GetMoListFromCmdletParameter(out IList<SdkObject> moList, out string parameterName, out bool isServerParameterObnOnly)
      {
         moList = MoHelper.ConvertToVersion<SdkObject>(VM);
         parameterName = nameof(VM);
         isServerParameterObnOnly = false;
      }

      protected override void BeforeDoWork(VIConnection connection, List<SdkObject> moList)
      {
         if (moList != null)
         {
            WriteVerbose(string.Format(Strings.Core_VirtualDeviceCreator_BeforeDoWork, CmdletName, FormattingHelper.NamesToString(moList.Cast<NamedObject>())));
         }
      }
   }
}
