using System.Net.Security;
using System.Security.Cryptography.X509Certificates;
using EvteTo.VimAutomation.ViCore.Types.V1;

namespace EvteTo.VimAutomation.ViCore.Interop.V1.Certificate
{
   /// <summary>
   /// Checks the certificate a server presents; one that is not trusted goes to the callback with
   /// the configured action, which decides whether the connection goes on.
   /// </summary>
   public interface IServerCertificateValidationManager
   {
      string Host { get; }

      string CertificateThumbprint { get; }

      /// <summary>
      /// Why the certificate is not trusted, naming host and thumbprint.
      /// </summary>
      string WarningMessage { get; }

      IInvalidCertificateMediator Mediator { get; }

      PromptAction PromptActionSelected { get; set; }

      bool ValidateServerCertificate(string host, string certificateThumbprint);

      /// <summary>
      /// The same check as the process's callback for the certificates of web connections
      /// (ServicePointManager); the sender is the address the connection goes to.
      /// </summary>
      bool RemoteCertificateValidationHandler(object sender, X509Certificate certificate, X509Chain chain, SslPolicyErrors sslPolicyErrors);
   }

   /// <summary>
   /// How the certificate check talks to the user.
   /// </summary>
   public interface IInvalidCertificateMediator
   {
      PromptAction PromptInvalidCertificateAction(string warningMessage);

      void WriteValidationWarning(string warningMessage);
   }

   /// <summary>
   /// A question of the certificate check to a user interface that polls for it; the module's commands
   /// ask through their host instead.
   /// </summary>
   public interface IInvalidCertificateUiEventRequest
   {
   }
}
