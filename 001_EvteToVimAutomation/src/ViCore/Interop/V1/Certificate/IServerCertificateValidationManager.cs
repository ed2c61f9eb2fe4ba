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
   }

   /// <summary>
   /// How the certificate check talks to the user.
   /// </summary>
   public interface IInvalidCertificateMediator
   {
      PromptAction PromptInvalidCertificateAction(string warningMessage);

      void WriteValidationWarning(string warningMessage);
   }
}
