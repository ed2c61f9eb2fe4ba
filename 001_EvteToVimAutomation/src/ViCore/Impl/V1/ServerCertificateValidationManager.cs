using System;
using System.Net.Security;
using System.Security.Cryptography.X509Certificates;
using EvteTo.VimAutomation.ViCore.Cmdlets.Resources;
using EvteTo.VimAutomation.ViCore.Interop.V1.Certificate;
using EvteTo.VimAutomation.ViCore.Types.V1;
using EvteTo.VimAutomation.ViCore.Util10;
using EvteTo.VimAutomation.ViCore.Util10.Certificate;

namespace EvteTo.VimAutomation.ViCore.Impl.V1
{
   internal class ServerCertificateValidationManager : IServerCertificateValidationManager
   {
      private readonly Func<BadCertificateAction, IServerCertificateValidationManager, bool> _callback;

      public ServerCertificateValidationManager(Func<BadCertificateAction, IServerCertificateValidationManager, bool> callback,
         IInvalidCertificateMediator mediator)
      {
         _callback = callback;
         Mediator = mediator;
      }

      public string Host { get; private set; }

      public string CertificateThumbprint { get; private set; }

      public string WarningMessage { get; private set; }

      public IInvalidCertificateMediator Mediator { get; }

      public PromptAction PromptActionSelected { get; set; }

      /// <summary>
      /// A certificate the user accepted for the host passes; any other goes to the callback with
      /// the configured action.
      /// </summary>
      public bool ValidateServerCertificate(string host, string certificateThumbprint)
      {
         if (TrustedCertificateStore.IsTrusted(host, certificateThumbprint))
         {
            return true;
         }

         Host = host;
         CertificateThumbprint = certificateThumbprint;
         WarningMessage = string.Format(Strings.Core_ServerCertificateValidation_NotTrusted, host, certificateThumbprint);
         return _callback(SettingsManager.InvalidCertificateAction, this);
      }

      /// <summary>
      /// As for the management servers, whoever signed the certificate, it is trusted once the user
      /// accepted it for the host.
      /// </summary>
      public bool RemoteCertificateValidationHandler(object sender, X509Certificate certificate, X509Chain chain, SslPolicyErrors sslPolicyErrors)
      {
         return ValidateServerCertificate(((Uri)sender).Host, BitConverter.ToString(certificate.GetCertHash()).Replace('-', ':'));
      }
   }
}
