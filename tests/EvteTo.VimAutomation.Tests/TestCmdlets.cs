using System.Collections.Generic;
using System.Management.Automation;
using EvteTo.VimAutomation.Sdk.Types.V1;
using EvteTo.VimAutomation.Sdk.Types.V1.ErrorHandling.VimException;
using EvteTo.VimAutomation.Sdk.Util10Ps.BaseCmdlet;
using EvteTo.VimAutomation.ViCore.Interop.V1;
using EvteTo.VimAutomation.ViCore.Interop.V1.Task;
using EvteTo.VimAutomation.ViCore.Types.V1;
using BaseCmdlet = EvteTo.VimAutomation.ViCore.Util10Ps.BaseCmdlet.BaseCmdlet;
using ErrorCategory = EvteTo.VimAutomation.Sdk.Types.V1.ErrorHandling.VimException.ErrorCategory;
using SdkObject = EvteTo.VimAutomation.Sdk.Interop.V1.VIObjectCoreInterop;

namespace EvteTo.VimAutomation.Tests
{
   /// <summary>
   /// A command shaped like the module's sequential ones: it writes the name of each server it
   /// works on, and fails on the server FailOn names.
   /// </summary>
   [Cmdlet(VerbsCommon.Get, "TestServerName")]
   public class GetTestServerName : BaseCmdlet
   {
      [Parameter]
      [ObnArgumentTransformation(typeof(VIServer), Critical = true)]
      public VIServer[] Server { get; set; }

      [Parameter]
      public string FailOn { get; set; }

      public override List<VIConnection> ConnectionListFromParameter => GetConnectionListFromParameter(Server);

      protected override void GetMoListFromCmdletParameter(out IList<SdkObject> moList, out string parameterName, out bool isServerParameterObnOnly)
      {
         moList = null;
         parameterName = "Server";
         isServerParameterObnOnly = false;
      }

      protected override List<TaskInterop> DoWork(VIAutomation client, List<VIObjectCoreInterop> moList)
      {
         if (client.Server.Name == FailOn)
         {
            throw new VimException("Test_Failure", ErrorCategory.InvalidOperation, "Failed on " + FailOn);
         }
         WriteObject(client.Server.Name);
         return null;
      }
   }
}
