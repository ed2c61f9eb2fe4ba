/*
 * Connects to SRM servers and outputs one server object per connection. In the ManualConnect set
 * it connects by address and prompts for credentials when none are given; in the Default set the
 * base processing runs and DoWork connects through the SRM services related to the supplied VI
 * client, without prompting. Each result is marked in use, written to the pipeline and, unless
 * NotDefault is set, added to the global default SRM server variable. From BeginProcessing until
 * EndProcessing or Dispose, the process-wide certificate validation callback is replaced by one
 * that writes warnings and prompts through the host; the earlier callback is then restored.
 */
using System;
using System.Management.Automation;
using System.Management.Automation.Host;
using System.Net.Security;
using EvteTo.VimAutomation.ViCore.Types.V1;
using EvteTo.VimAutomation.ViCore.Interop.V1;
using EvteTo.VimAutomation.ViCore.Interop.V1.Certificate;
using EvteTo.VimAutomation.ViCore.Interop.V1.Srm;
using EvteTo.VimAutomation.ViCore.Util10Ps.BaseCmdlet;
using EvteTo.VimAutomation.ViCore.Util10Ps.Certificate;
using EvteTo.VimAutomation.Sdk.Types.V1.ErrorHandling.VimException;
using EvteTo.VimAutomation.Sdk.Util10;
using EvteTo.VimAutomation.Sdk.Util10Ps;
using EvteTo.VimAutomation.Sdk.Util10Ps.BaseCmdlet;
using EvteTo.VimAutomation.ViCore.Interop.V1.Task;
using EvteTo.VimAutomation.ViCore.Types.V1.Srm;
using BaseCmdlet = EvteTo.VimAutomation.ViCore.Util10Ps.BaseCmdlet.BaseCmdlet;
using ErrorCategory = EvteTo.VimAutomation.Sdk.Types.V1.ErrorHandling.VimException.ErrorCategory;

namespace EvteTo.VimAutomation.ViCore.Cmdlets.Commands.Srm
{
   using Resources = EvteTo.VimAutomation.ViCore.Cmdlets.Resources.Strings;

   [Cmdlet(VerbsCommunications.Connect, "SrmServer", DefaultParameterSetName = ViParamSet,
      ConfirmImpact = ConfirmImpact.None)]
   [OutputType(typeof(SrmServer))]
   public class ConnectSrmServer : BaseCmdlet, IDisposable
   {
      public const string DefaultSrmServerVariableName = "DefaultSrmServers";
      public const string ManualParamSet = "ManualConnect";
      public const string ViParamSet = "Default";

      /// <summary>
      /// Reads and writes the PowerShell variable "global:DefaultSrmServers"; BaseSrmCmdlet builds
      /// its manager from the same constant, so servers added here become the default connections
      /// of the SRM cmdlets.
      /// </summary>
      private readonly PSSessionManager<SrmServerInterop> _sessionManager = new PSSessionManager<SrmServerInterop>(String.Format("global:{0}", DefaultSrmServerVariableName));
      private string _protocol;
      /// <summary>
      /// The callback that was active before BeginProcessing, kept so EndCertificateHandlingScope
      /// can put it back.
      /// </summary>
      private RemoteCertificateValidationCallback _previousHandler;

      #region Parameters

      [Parameter(Position = 0, Mandatory = true, ParameterSetName = ManualParamSet)]
      [ValidateNotNullOrEmpty]
      public string SrmServerAddress { get; set; }

      /// <summary>
      /// Nullable so an omitted port reaches ConnectSrmServers as null; a given value must lie
      /// between 0 and 65535.
      /// </summary>
      [Parameter]
      [ValidateRange(0, 65535)]
      [ValidateNotNull]
      public int? Port { get; set; }

      [Parameter]
      [ValidateSet("http", "https", IgnoreCase = true)]
      public string Protocol
      {
         [System.Diagnostics.DebuggerStepThrough]
         get { return _protocol; }
         // Stored lower-cased, so "HTTPS" (accepted by the case-insensitive ValidateSet) is passed
         // on as "https".
         set { _protocol = value.ToLower(); }
      }

      [Parameter]
      [Alias("Username")]
      [ValidateNotNullOrEmpty]
      public string User { get; set; }

      [Parameter]
      [SecureStringArgumentTransformation]
      [ValidateNotNullOrEmpty]
      public System.Security.SecureString Password { get; set; }

      [Parameter]
      [ValidateNotNullOrEmpty]
      public PSCredential Credential { get; set; }

      /// <summary>
      /// Cannot be combined with RemoteUser or RemotePassword; GetRemoteCredentials enforces this.
      /// </summary>
      [Parameter]
      public PSCredential RemoteCredential { get; set; }


      [Parameter]
      [ValidateNotNullOrEmpty]
      [Alias("RemoteUsername")]
      public string RemoteUser { get; set; }

      [Parameter]
      [SecureStringArgumentTransformation]
      public System.Security.SecureString RemotePassword { get; set; }

      [Parameter]
      public SwitchParameter NotDefault { get; set; }

      [Parameter(ParameterSetName = ManualParamSet)]
      [ValidateNotNullOrEmpty]
      public string Locale { get; set; }

      [Parameter]
      public SwitchParameter IgnoreCertificateErrors { get; set; }

      /// <summary>
      /// Belongs only to the Default set and can arrive from the pipeline.
      /// </summary>
      [Parameter(ValueFromPipeline = true, ParameterSetName = ViParamSet)]
      [ObnArgumentTransformation(new[] { typeof(VIServer) }, Critical = true)]
      public VIServer[] Server { get; set; }

      #endregion
      #region Overridden methods
      protected override Type[] AffectedObjectTypes
      {
         get { return null; }
      }

      public override System.Collections.Generic.List<EvteTo.VimAutomation.Sdk.Types.V1.VIConnection> ConnectionListFromParameter => GetConnectionListFromParameter(Server);

      protected override void ProcessRecordErrorHandled()
      {
         // The ManualConnect set is handled completely here and returns early, so the base record
         // processing, and with it DoWork, never runs for that set.
         if (ParameterSetName == ManualParamSet)
         {
            ProcessManualParamset();
            return;
         }
         base.ProcessRecordErrorHandled();
      }

      private void ProcessManualParamset()
      {
         // Passing true makes a missing credential trigger a host prompt; the result is null only
         // when the prompt returns nothing.
         var credentials = GetCredentials(true);
         if (credentials == null)
         {
            throw new Exception(Resources.ConnectSrmServer_ProcessDefaultParamset_NoCredentialSpecified);
         }
         var remoteCredentials = GetRemoteCredentials();

         SrmServerInterop srmServer;
         // With remote credentials the overload that also takes the remote pair is used; Locale is
         // passed in both cases.
         if (remoteCredentials != null)
         {
            srmServer = ViCoreServiceFactory.ViCoreService.SrmComponent.ConnectSrmServers(SrmServerAddress, Port, Protocol,
               credentials.UserName, credentials.Password, remoteCredentials.UserName, remoteCredentials.Password, Locale);
         }
         else
         {
            srmServer = ViCoreServiceFactory.ViCoreService.SrmComponent.ConnectSrmServers(SrmServerAddress, Port, Protocol,
               credentials.UserName, credentials.Password, Locale);
         }
         ProcessSrmServerResult(srmServer);
      }

      /// <summary>
      /// Rules: RemoteCredential together with RemoteUser or RemotePassword throws an
      /// InvalidArgument VimException; without RemoteCredential, exactly one of RemoteUser and
      /// RemotePassword also throws; both give a credential; neither gives null.
      /// </summary>
      private PSCredential GetRemoteCredentials()
      {
         PSCredential remoteCredentials;

         if (null != RemoteCredential)
         {
            if ((null != RemotePassword) || (null != RemoteUser))
            {
               throw new VimException("ConnectSrmServer_GetCredentials_BothCredentialAndUserOrPassSpecified", ErrorCategory.InvalidArgument,
                      Resources.ConnectSrmServer_GetCredentials_BothCredentialAndUserOrPassSpecified);
            }

            // All leading backslashes are trimmed from the user name, so "\admin" or "\\admin"
            // becomes "admin".
            remoteCredentials = new PSCredential(RemoteCredential.UserName.TrimStart(@"\".ToCharArray()), RemoteCredential.Password);
         }
         else
         {
            // The XOR is true when exactly one of the two was supplied, e.g. RemoteUser without
            // RemotePassword.
            bool partialRemoteCreds = (null == RemoteUser) ^ (null == RemotePassword);

            if (partialRemoteCreds)
            {
               throw new VimException("ConnectSrmServer_GetRemoteCredentials_PartialRemoteCredentials", ErrorCategory.InvalidArgument,
                      Resources.ConnectSrmServer_GetRemoteCredentials_PartialRemoteCredentials);
            }

            if ((null != RemoteUser) && (null != RemotePassword))
            {
               remoteCredentials = new PSCredential(RemoteUser, RemotePassword);
            }
            else
            {
               remoteCredentials = null;
            }
         }

         return remoteCredentials;
      }

      /// <summary>
      /// Never prompts (GetCredentials(false)); the four branches cover every combination of local
      /// and remote credentials being present or absent. It returns null because the results are
      /// written directly in ProcessSrmServerResult.
      /// </summary>
      protected override System.Collections.Generic.List<TaskInterop> DoWork(VIAutomation client, System.Collections.Generic.List<VIObjectCoreInterop> moList)
      {
         var credentials = GetCredentials(false);
         PSCredential remoteCredentials = GetRemoteCredentials();

         System.Collections.Generic.IEnumerable<SrmServerInterop> srmServers;

         // Looks up the SRM services related to the given VI client; every ConnectSrmServers call
         // below goes through this object.
         var connections = ViCoreServiceFactory.ViCoreService.SrmComponent.GetRelatedSrmService(client);
         if (credentials != null)
         {
            if (remoteCredentials != null)
            {
               srmServers = connections.ConnectSrmServers(Port, Protocol,
                  credentials.UserName, credentials.Password, remoteCredentials.UserName, remoteCredentials.Password, null);
            }
            else
            {
               srmServers = connections.ConnectSrmServers(Port, Protocol,
                  credentials.UserName, credentials.Password);
            }
         }
         else if (remoteCredentials != null)
         {
            // Only remote credentials were given, so the local user name and password are passed
            // as null.
            srmServers = connections.ConnectSrmServers(Port, Protocol, null,
               null, remoteCredentials.UserName, remoteCredentials.Password);
         }
         else
         {
            srmServers = connections.ConnectSrmServers(Port, Protocol);
         }

         // Each connected server is published separately; an empty result writes nothing.
         foreach (var item in srmServers)
         {
            ProcessSrmServerResult(item);
         }
         return null;
      }

      private void ProcessSrmServerResult(SrmServerInterop srmServer)
      {
         // BeginConnectionUse is paired with EndConnectionUse and IsInUse in Disconnect-SrmServer,
         // which disconnects only once the server is no longer in use.
         srmServer.BeginConnectionUse();
         if (!NotDefault)
         {
            _sessionManager.AddServerToDefaultServersPSVariables(srmServer, SessionState, Host);
         }

         WriteObject(srmServer);
      }

      /// <summary>
      /// Credential cannot be combined with User or Password, which throws a plain Exception. User
      /// and Password together build a credential as given, without trimming. Otherwise, for
      /// example User without Password, the host prompt runs when requireCredentials is true, with
      /// User prefilled and SrmServerAddress as the target; when it is false, the method returns
      /// null.
      /// </summary>
      private PSCredential GetCredentials(bool requireCredentials)
      {
         if (Credential != null)
         {
            if ((Password != null) || (User != null))
            {
               throw new Exception(Resources.ConnectSrmServer_GetCredentials_BothCredentialAndUserOrPassSpecified);
            }

            return new PSCredential(Credential.UserName.TrimStart(@"\".ToCharArray()), Credential.Password);
         }
         else if ((User != null) && (Password != null))
         {
            return new PSCredential(User, Password);
         }

         PSCredential cred;
         if (requireCredentials)
         {
            cred = Host.UI.PromptForCredential(Resources.ConnectSrmServer_GetCredentials_OperationName,
                string.Format(Resources.ConnectSrmServer_GetCredentials_PromptForCred, SrmServerAddress), User, SrmServerAddress,
                PSCredentialTypes.Generic, PSCredentialUIOptions.Default);
         }
         else
         {
            cred = null;
         }

         if (cred == null)
         {
            return null;
         }

         // A prompted user name gets the same leading-backslash trimming as Credential.
         return new PSCredential(cred.UserName.TrimStart(@"\".ToCharArray()), cred.Password);
      }

      protected override void BeginProcessingErrorHandled()
      {
         // The callback is swapped before the base begin processing and stays in place until
         // EndProcessing or Dispose.
         BeginCertificateHandlingScope();
         base.BeginProcessingErrorHandled();
      }

      protected override void EndProcessingErrorHandled()
      {
         // The previous process-wide callback is restored first; Dispose restores it when
         // EndProcessing is never reached.
         EndCertificateHandlingScope();
         base.EndProcessingErrorHandled();
      }
      #endregion

      #region Certificate Handling

      /// <summary>
      /// The validator reports warnings through MessageWriter, which calls WriteWarning, and
      /// prompts through the host UI via the mediator. Its handler becomes the process-wide
      /// callback.
      /// </summary>
      private void BeginCertificateHandlingScope()
      {
         _previousHandler = System.Net.ServicePointManager.ServerCertificateValidationCallback;
         var mediator = new ErrorMessageMediator(MessageWriter, Host.UI);
         var certificateValidator =
             ViCoreServiceFactory.ViCoreService.GetServerCertificateValidationManager(PromptForInvalidCertificateActionCallback, mediator);
         System.Net.ServicePointManager.ServerCertificateValidationCallback = certificateValidator.RemoteCertificateValidationHandler;
      }

      private bool PromptForInvalidCertificateActionCallback(BadCertificateAction badCertificateAction, IServerCertificateValidationManager certificateValidator)
      {
         // The switch overrides whatever action the validator chose with Ignore before the shared
         // helper decides.
         if (IgnoreCertificateErrors)
         {
            badCertificateAction = BadCertificateAction.Ignore;
         }
         return SharedCertificateHelper.PromptForInvalidCertificateActionCallback(badCertificateAction, certificateValidator);
      }

      private void MessageWriter(string s)
      {
         WriteWarning(s);
      }

      private void EndCertificateHandlingScope()
      {
         System.Net.ServicePointManager.ServerCertificateValidationCallback = _previousHandler;
      }

      /// <summary>
      /// Called also when the pipeline is stopped or a terminating error ends the cmdlet.
      /// </summary>
      public void Dispose()
      {
         // Reassigns the saved callback; when EndProcessing already ran, this writes the same
         // value again.
         EndCertificateHandlingScope();
      }

      /// <summary>
      /// Supports only prompting and writing warnings; every other member throws
      /// InvalidOperationException.
      /// </summary>
      private class ErrorMessageMediator : IInvalidCertificateMediator
      {
         private readonly Action<string> _messageWriter;
         private readonly PSHostUserInterface _hostUI;

         public ErrorMessageMediator(Action<string> messageWriter, PSHostUserInterface hostUi)
         {
            _messageWriter = messageWriter;
            _hostUI = hostUi;
         }

         public IInvalidCertificateUiEventRequest UiEventRequest
         {
            get { throw new InvalidOperationException("Operation is not supported for this mediator."); }
         }

         public int TimeoutMs
         {
            get { throw new InvalidOperationException("Operation is not supported for this mediator."); }
         }

         public IInvalidCertificateUiEventRequest PollForRequest()
         {
            throw new InvalidOperationException("Operation is not supported for this mediator.");
         }

         public PromptAction PromptInvalidCertificateAction(string warningMessage)
         {
            // The warning text is not passed on; the shared helper prompts through the host UI on
            // its own.
            return SharedCertificateHelper.PromptForInvalidCertificateAction(_hostUI);
         }

         public void WriteValidationWarning(string warningMessage)
         {
            _messageWriter(warningMessage);
         }

         public void ReportWriteWarningCompleted()
         {
            throw new InvalidOperationException("Operation is not supported for this mediator.");
         }

         public void ReportRequestCompleted(PromptAction promptAction)
         {
            throw new InvalidOperationException("Operation is not supported for this mediator.");
         }
      }
      #endregion
   }
}
