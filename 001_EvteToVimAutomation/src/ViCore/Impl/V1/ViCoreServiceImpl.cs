/*
 * Hands out the client manager and the SRM component, finds a client's service by type, builds
 * certificate validators, and reads or writes the settings of the Session, User and AllUsers
 * scopes. Both configuration methods visit those scopes in that fixed order and act only on the
 * ones whose flag is set in the given scope, so the returned array follows that order.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using EvteTo.VimAutomation.ViCore.Interop.V1;
using EvteTo.VimAutomation.ViCore.Impl.V1.Srm;
using EvteTo.VimAutomation.ViCore.Interop.V1.Certificate;
using EvteTo.VimAutomation.ViCore.Interop.V1.Srm;
using EvteTo.VimAutomation.ViCore.Types.V1;
using EvteTo.VimAutomation.ViCore.Util10;
using EvteTo.VimAutomation.ViCore.Util10.Settings.Common;

namespace EvteTo.VimAutomation.ViCore.Impl.V1
{
   internal class ViCoreServiceImpl : ViCoreService
   {
      public ClientManager ClientManager { get; } = new ClientManagerImpl();

      public SrmComponent SrmComponent { get; } = new SrmComponentImpl();

      public object GetClientService(VIAutomation client, Type serviceType)
      {
         // Takes the first property declared on the VIAutomation interface whose type equals
         // serviceType exactly and reads it from the client. A base or derived type does not
         // match, and no match gives null.
         return typeof(VIAutomation).GetProperties().Where(p => p.PropertyType == serviceType).Select(p => p.GetValue(client)).FirstOrDefault();
      }

      public ModuleConfiguration[] GetViToolkitConfiguration(ConfigurationScope scope)
      {
         return new[] { ConfigurationScope.Session, ConfigurationScope.User, ConfigurationScope.AllUsers }
            .Where(flag => SettingsScope.IsFlagSpecified(scope, flag)).Select(SettingsManager.Get).ToArray();
      }

      public IServerCertificateValidationManager GetServerCertificateValidationManager(
         Func<BadCertificateAction, IServerCertificateValidationManager, bool> invalidCertificateActionCallback,
         IInvalidCertificateMediator mediator)
      {
         return new ServerCertificateValidationManager(invalidCertificateActionCallback, mediator);
      }

      public ModuleConfiguration[] SetVIToolkitConfiguration(ProxyPolicy? proxyPolicy, DefaultVIServerMode? defaultServerMode,
         bool? participateInCeip, ProxyPolicy? ceipDataTransferProxyPolicy, bool? displayDeprecationWarnings,
         BadCertificateAction? invalidCertificateAction, int? webOperationTimeoutSeconds, string vmConsoleWindowBrowser,
         bool vmConsoleWindowBrowserSpecified, ConfigurationScope scope)
      {
         var result = new List<ModuleConfiguration>();
         foreach (ConfigurationScope flag in new[] { ConfigurationScope.Session, ConfigurationScope.User, ConfigurationScope.AllUsers })
         {
            if (!SettingsScope.IsFlagSpecified(scope, flag))
            {
               continue;
            }

            var settings = SettingsManager.Get(flag);
            // A null argument keeps the scope's current value, so only the settings that were
            // given change.
            settings.ProxyPolicy = proxyPolicy ?? settings.ProxyPolicy;
            settings.DefaultVIServerMode = defaultServerMode ?? settings.DefaultVIServerMode;
            settings.ParticipateInCEIP = participateInCeip ?? settings.ParticipateInCEIP;
            settings.CEIPDataTransferProxyPolicy = ceipDataTransferProxyPolicy ?? settings.CEIPDataTransferProxyPolicy;
            settings.DisplayDeprecationWarnings = displayDeprecationWarnings ?? settings.DisplayDeprecationWarnings;
            settings.InvalidCertificateAction = invalidCertificateAction ?? settings.InvalidCertificateAction;
            settings.WebOperationTimeoutSeconds = webOperationTimeoutSeconds ?? settings.WebOperationTimeoutSeconds;
            // The browser needs its own flag because null is a value it may be set to, unlike the
            // nullable settings above.
            if (vmConsoleWindowBrowserSpecified)
            {
               settings.VMConsoleWindowBrowser = vmConsoleWindowBrowser;
            }
            // Each scope is saved on its own. With scope User and AllUsers, both stores change,
            // User first, and both appear in the result.
            SettingsManager.Save(settings);
            result.Add(settings);
         }
         return result.ToArray();
      }
   }
}
