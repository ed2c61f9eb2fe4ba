using System;
using System.Collections.Generic;
using System.Management.Automation;
using EvteTo.VimAutomation.Sdk.Interop.V1;
using EvteTo.VimAutomation.Sdk.Types.V1.ErrorHandling.VimException;
using EvteTo.VimAutomation.ViCore.Interop.V1;
using EvteTo.VimAutomation.ViCore.Interop.V1.Certificate;
using EvteTo.VimAutomation.ViCore.Interop.V1.Task;
using EvteTo.VimAutomation.ViCore.Types.V1;
using EvteTo.VimAutomation.ViCore.Util10Ps.BaseCmdlet;
using EvteTo.VimAutomation.ViCore.Util10Ps.Certificate;
using VIObjectCoreInterop = EvteTo.VimAutomation.ViCore.Interop.V1.VIObjectCoreInterop;

namespace EvteTo.VimAutomation.ViCore.Cmdlets.Commands
{
   /// <summary>
   /// Connects to each given server, checking its certificate with the configured
   /// InvalidCertificateAction, logs in, writes the server and makes it a default server.
   /// </summary>
   [Cmdlet(VerbsCommunications.Connect, "VIServer")]
   [OutputType(typeof(VIServer))]
   public class ConnectVIServer : BaseCmdlet
   {
      [Parameter(Mandatory = true, Position = 0, ValueFromPipeline = true)]
      [ValidateNotNullOrEmpty]
      public string[] Server { get; set; }

      [Parameter]
      [ValidateRange(0, 65535)]
      public int Port { get; set; } = 443;

      [Parameter]
      [Alias("Username")]
      public string User { get; set; }

      [Parameter]
      public string Password { get; set; }

      protected override void GetMoListFromCmdletParameter(out IList<EvteTo.VimAutomation.Sdk.Interop.V1.VIObjectCoreInterop> moList, out string parameterName, out bool isServerParameterObnOnly)
      {
         moList = null;
         parameterName = "Server";
         isServerParameterObnOnly = false;
      }

      /// <summary>
      /// There is no connection to work on before this command makes one, so it does not run the
      /// per-connection work of the base.
      /// </summary>
      protected override void ProcessRecordErrorHandled()
      {
         foreach (var name in Server)
         {
            try
            {
               var certificateValidator = ViCoreServiceFactory.ViCoreService.GetServerCertificateValidationManager(
                  SharedCertificateHelper.PromptForInvalidCertificateActionCallback, new CertificateMediator(this));
               var server = ViCoreServiceFactory.ViCoreService.ClientManager.ConnectViServer(
                  "https", name, Port, User, Password, certificateValidator);

               // A refused certificate has been reported by the certificate check.
               if (server != null)
               {
                  SessionStateManager.AddServerToDefaultVIServersPSVariables(new List<VIServerInterop> { server }, SessionState, Host);
                  WriteObject(server);
               }
            }
            catch (VimException e)
            {
               CoreServiceFactory.CoreService.ErrorService.ProcessError(e);
            }
         }
      }

      protected override List<TaskInterop> DoWork(VIAutomation client, List<VIObjectCoreInterop> moList)
      {
         throw new NotSupportedException("Connect-VIServer connects in ProcessRecordErrorHandled.");
      }

      /// <summary>
      /// Asks through the host's UI and writes the certificate warnings as warnings of the command.
      /// </summary>
      private class CertificateMediator : IInvalidCertificateMediator
      {
         private readonly ConnectVIServer _cmdlet;

         public CertificateMediator(ConnectVIServer cmdlet)
         {
            _cmdlet = cmdlet;
         }

         public PromptAction PromptInvalidCertificateAction(string warningMessage)
         {
            return SharedCertificateHelper.PromptForInvalidCertificateAction(_cmdlet.Host.UI);
         }

         public void WriteValidationWarning(string warningMessage)
         {
            _cmdlet.WriteWarning(warningMessage);
         }
      }
   }
}
