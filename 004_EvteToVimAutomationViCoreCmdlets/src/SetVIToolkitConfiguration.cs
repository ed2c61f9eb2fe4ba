/*
 * Implements a PowerShell command that changes module configuration settings and writes out the
 * configuration the service returns. Each parameter setter stores its value and marks it as given,
 * either with a separate flag or by using a nullable field. BeginProcessing then rejects a call
 * that changes nothing, requires administrator rights unless the scope is User only, and checks
 * that the browser path exists. ProcessRecord asks ShouldProcess for approval and hands the
 * service only the settings that were given, with null for the rest. When Single mode is set, it
 * also trims the session's default server list down to its first entry.
 */
using System;
using System.IO;
using System.Management.Automation;
using EvteTo.VimAutomation.ViCore.Cmdlets.Resources;
using EvteTo.VimAutomation.ViCore.Interop.V1;
using V1Interop = EvteTo.VimAutomation.ViCore.Interop.V1;
using EvteTo.VimAutomation.ViCore.Types.V1;
using EvteTo.VimAutomation.ViCore.Util10;
using EvteTo.VimAutomation.ViCore.Util10.Common;
using EvteTo.VimAutomation.ViCore.Util10.Settings.Common;
using EvteTo.VimAutomation.ViCore.Util10Ps;
using BaseCmdlet = EvteTo.VimAutomation.ViCore.Util10Ps.BaseCmdlet;

namespace EvteTo.VimAutomation.ViCore.Cmdlets.Commands
{
   /// <summary>
   /// With ConfirmImpact High and PowerShell's default ConfirmPreference of High, ShouldProcess
   /// prompts for confirmation unless the caller passes -Confirm:$false or -WhatIf.
   /// </summary>
   [Cmdlet(VerbsCommon.Set, "PowerCLIConfiguration", SupportsShouldProcess = true, ConfirmImpact = ConfirmImpact.High)]
   [OutputType(typeof(ModuleConfiguration))]
   public class SetVIToolkitConfiguration : PSCmdlet
   {
      /// <summary>
      /// Each value field is paired with a Specified flag because an enum or int left at its
      /// default of 0 can't be told apart from the same value given explicitly.
      /// </summary>
      private ProxyPolicy _proxyPolicy;
      private bool _proxyPolicySpecified;
      private DefaultVIServerMode _defaultServerMode;
      private bool _defaultServerModeSpecified;
      /// <summary>
      /// Null means the parameter was not given, so ProcessRecord can pass the field straight
      /// through as "leave unchanged".
      /// </summary>
      private bool? _participateInCeip;
      private ProxyPolicy _ceipProxyPolicy;
      private bool _ceipProxyPolicySpecified;
      private bool? _displayDeprecationWarnings;
      private BadCertificateAction _invalidCertificateAction;
      private bool _invalidCertificateActionSpecified;
      private int _webOperationTimeoutSeconds;
      private bool _webOperationTimeoutSecondsSpecified;
      private string _vmConsoleWindowBrowser;
      private bool _vmConsoleWindowBrowserSpecified;
      private ConfigurationScope _scope;
      private bool _scopeSpecified;

      #region Input parameters

      /// <summary>
      /// Because this parameter binds from the pipeline, ProcessRecord runs once for each piped
      /// proxy policy.
      /// </summary>
      [ValidateNotNullOrEmpty]
      [Parameter(ValueFromPipeline = true)]
      public ProxyPolicy ProxyPolicy
      {
         get { return _proxyPolicy; }
         // Parameter binding calls this setter, so the flag is set even when the bound value
         // equals the enum default.
         set
         {
            _proxyPolicy = value;
            _proxyPolicySpecified = true;
         }
      }

      [ValidateNotNullOrEmpty]
      [Parameter]
      public DefaultVIServerMode DefaultVIServerMode
      {
         get { return _defaultServerMode; }
         set
         {
            _defaultServerMode = value;
            _defaultServerModeSpecified = true;
         }
      }

      [ValidateNotNullOrEmpty]
      [Parameter]
      public BadCertificateAction InvalidCertificateAction
      {
         get { return _invalidCertificateAction; }
         set
         {
            _invalidCertificateAction = value;
            _invalidCertificateActionSpecified = true;
         }
      }

      [Parameter]
      public bool ParticipateInCeip
      {
         // Reports false when the parameter is unset, so it hides the difference between unset and
         // false; the code reads the nullable field directly wherever that difference matters.
         get { return _participateInCeip ?? false; }
         set { _participateInCeip = value; }
      }

      [ValidateNotNullOrEmpty]
      [Parameter]
      public ProxyPolicy CEIPDataTransferProxyPolicy
      {
         get { return _ceipProxyPolicy; }
         set
         {
            _ceipProxyPolicy = value;
            _ceipProxyPolicySpecified = true;
         }
      }

      [Parameter]
      public bool DisplayDeprecationWarnings
      {
         get { return _displayDeprecationWarnings ?? false; }
         set { _displayDeprecationWarnings = value; }
      }

      [ValidateNotNullOrEmpty]
      [Parameter]
      [Alias("EsxcliOperationTimeoutSeconds")]
      public int WebOperationTimeoutSeconds
      {
         get { return _webOperationTimeoutSeconds; }
         set
         {
            // Zero is rejected during binding; a positive value is a number of seconds and a
            // negative one requests an infinite timeout.
            if (value == 0)
            {
               throw new ParameterBindingException("0 is not a valid timeout value. " +
                     "Please, specify a positive value or (in case you want to specify an infinite timeout) a negative value.");
            }

            _webOperationTimeoutSeconds = value;
            _webOperationTimeoutSecondsSpecified = true;
         }
      }

      [Parameter]
      public string VMConsoleWindowBrowser
      {
         get { return _vmConsoleWindowBrowser; }
         // A null or empty value still marks the parameter as given, and ProcessRecord passes the
         // value together with this flag, so clearing the browser stays distinguishable from
         // leaving it alone.
         set
         {
            _vmConsoleWindowBrowser = value;
            _vmConsoleWindowBrowserSpecified = true;
         }
      }

      [Parameter]
      public ConfigurationScope Scope
      {
         get { return _scope; }
         set
         {
            _scope = value;
            _scopeSpecified = true;
         }
      }

      #endregion Input parameters

      #region Overridden methods

      protected override void BeginProcessing()
      {
         base.BeginProcessing();

         // check for empty configuration; a proxy policy may still come from the pipeline
         if (!MyInvocation.ExpectingInput &&
             !_proxyPolicySpecified &&
             !_defaultServerModeSpecified &&
             !_participateInCeip.HasValue &&
             !_ceipProxyPolicySpecified &&
             !_displayDeprecationWarnings.HasValue &&
             !_invalidCertificateActionSpecified &&
             !_webOperationTimeoutSecondsSpecified &&
             !_scopeSpecified &&
             !_vmConsoleWindowBrowserSpecified)
         {
            // For example, running the command with no parameters and no pipeline input throws
            // here; when input is expected, the check is skipped because ProxyPolicy may still
            // arrive from the pipeline.
            throw ExceptionHelper.NewInvalidArgument("Core_SetVIToolkitConfiguration_ProcessRecord_InvalidArgument", null, new string[1]);
         }

         // check for required rights if scope is system
         if (!_scopeSpecified ||
             SettingsScope.IsFlagSpecified(Scope,
                                           ConfigurationScope.AllUsers))
         {
            // Runs when Scope is omitted (AllUsers is the default) or when the given flags include
            // AllUsers. A User-only scope needs no administrator rights.
            if (!SecurityHelper.IsCurrentUserAdministrator())
            {
               // For example, -Scope User skips this check, while omitting -Scope or including
               // AllUsers in the flags throws here for a non-administrator.
               throw ExceptionHelper.NewInvalidArgument("Core_SetVIToolkitConfiguration_ProcessRecord_InvalidScope", null, new string[1]);
            }
         }

         // Runs once, before any pipeline record, so a missing browser file stops the command
         // before anything is written.
         TryValidateVMConsoleWindowBrowser();
      }

      protected override void ProcessRecord()
      {
         string operationName = string.Format(Strings.Core_SetVIToolkitConfiguration_DoWork_OperationName,
                                              "vSphere PowerCLI");
         string actionMessage = string.Format(Strings.Core_SetVIToolkitConfiguration_DoWork_ActionMessage,
                                              operationName);
         // The CEIP text is added to the prompt only when participation is explicitly set to true,
         // not when it is set to false or omitted.
         if (_participateInCeip.HasValue && _participateInCeip.Value)
         {
            actionMessage += "\n" + Strings.Core_SetVIToolkitConfiguration_DoWork_JoinCeipDescription;
         }
         var actionCaption = Strings.Core_SetVIToolkitConfiguration_DoWork_ActionCaption;

         // Under -WhatIf, or when the user declines the prompt, this returns false, so nothing is
         // saved and nothing is output.
         if (ShouldProcess(actionMessage, actionMessage, actionCaption))
         {
            // Without -Scope the change goes to AllUsers scope, matching the administrator check in
            // BeginProcessing, which also runs when Scope is not given.
            ConfigurationScope scope = _scopeSpecified ? Scope : ConfigurationScope.AllUsers;

            // call interop
            WriteObject(ViCoreServiceFactory.ViCoreService.SetVIToolkitConfiguration(
                    proxyPolicy: _proxyPolicySpecified ? (ProxyPolicy?)_proxyPolicy : null,
                    defaultServerMode: _defaultServerModeSpecified ? (DefaultVIServerMode?)_defaultServerMode : null,
                    participateInCeip: _participateInCeip,
                    ceipDataTransferProxyPolicy: _ceipProxyPolicySpecified ? (ProxyPolicy?)_ceipProxyPolicy : null,
                    displayDeprecationWarnings: _displayDeprecationWarnings,
                    invalidCertificateAction: _invalidCertificateActionSpecified ? (BadCertificateAction?)_invalidCertificateAction : null,
                    webOperationTimeoutSeconds: _webOperationTimeoutSecondsSpecified ? (int?)_webOperationTimeoutSeconds : null,
                    vmConsoleWindowBrowser: _vmConsoleWindowBrowser,
                    vmConsoleWindowBrowserSpecified: _vmConsoleWindowBrowserSpecified,
                    scope: scope
                    ));

            // Check if we have to remove all but the first VI servers, because of 'Single' mode set.
            if (_defaultServerModeSpecified && _defaultServerMode == DefaultVIServerMode.Single)
            {
               // Reads the default server list from the session variable; the result may be null,
               // for example when no servers are connected.
               VIServer[] viServers = BaseCmdlet.SessionStateManager.GetDefaultVIServersFromPSVariable(SessionState);
               if (viServers != null)
               {
                  // Starting at index 1 keeps the first server; with three servers, for example,
                  // the entries at indices 1 and 2 are removed.
                  for (int i = 1; i < viServers.Length; i++)
                  {
                     BaseCmdlet.SessionStateManager.RemoveServerFromDefaultVIServersPSVariable(viServers[i], SessionState, Host);
                  }
               }
            }
         }
      }

      #endregion Overridden methods

      #region Private methods

      /// <summary>
      /// Checks the path only when the browser parameter was given a non-empty value; an empty
      /// value passes without any file check.
      /// </summary>
      private void TryValidateVMConsoleWindowBrowser()
      {
         if (_vmConsoleWindowBrowserSpecified &&
            !String.IsNullOrEmpty(_vmConsoleWindowBrowser))
         {
            // File.Exists also returns false for a directory or for a path the process cannot
            // access, so those cases raise the same not-found error, naming both the parameter and
            // the path.
            if (!File.Exists(_vmConsoleWindowBrowser))
            {
               throw ExceptionHelper.NewInvalidArgument("ViCore_SetVIToolkitConfiguration_TryValidateVMConsoleWindowBrowser_FileNotFound", "VMConsoleWindowBrowser", null, _vmConsoleWindowBrowser);
            }
         }
      }

      #endregion Private methods
   }
}
