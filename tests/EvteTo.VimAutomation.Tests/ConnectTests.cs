/*
 * Exercises Connect-VIServer against the test server. A good login becomes the default server, and
 * a bad password writes an error and leaves no server. For the server's untrusted certificate, the
 * invalid-certificate action decides whether it is refused, warned about, passed silently or asked
 * about. The prompt tests set Host.Answer before running and read Host.Prompts afterwards. That
 * shows whether a trust choice is remembered within one runspace, across new ones, or not at all.
 */
using System.Linq;
using EvteTo.VimAutomation.ViCore.Types.V1;
using Xunit;

namespace EvteTo.VimAutomation.Tests
{
   public class ConnectTests : TestSession
   {
      /// <summary>
      /// Expected to appear in the certificate error text and in the first certificate warning.
      /// </summary>
      private const string Thumbprint = "11:22:33:44:55:66:77:88:99:00:AA:BB:CC:DD:EE:FF:10:20:30:40";

      [Fact]
      public void ConnectWritesTheServerAndMakesItTheDefault()
      {
         var session = NewSession();
         // Three outputs come in order: the server written by Connect, $global:DefaultVIServer,
         // and the count of $global:DefaultVIServers. Assert.Same shows that the default is the
         // very object Connect wrote.
         var result = Run(session, Connect + "; $global:DefaultVIServer; $global:DefaultVIServers.Count");

         var server = (VIServer)result.Output[0].BaseObject;
         Assert.True(server.IsConnected);
         Assert.Equal("tester", server.User);
         Assert.Same(server, result.Output[1].BaseObject);
         Assert.Equal(1, result.Output[2].BaseObject);
      }

      [Fact]
      public void WrongPasswordIsAnErrorAndNoConnection()
      {
         var result = Run(NewSession(), "Connect-VIServer 127.0.0.1 -User tester -Password wrong; $global:DefaultVIServers.Count");

         Assert.Equal(new[] { "Core_ConnectivityService_Connect_InvalidLogin" }, result.ErrorIds);
         // The count is still written after the failed login, and it is 0.
         Assert.Equal(new object[] { 0 }, result.Output.Select(o => o.BaseObject));
      }

      [Fact]
      public void FailRefusesAnUntrustedCertificateNamingHostAndThumbprint()
      {
         // Fail stops the connect with no output, and the error text names the host and the
         // certificate thumbprint.
         var result = Run(NewSession(), "& $SetConfig -InvalidCertificateAction Fail -Scope Session -Confirm:$false | Out-Null; " + Connect);

         Assert.Empty(result.Output);
         Assert.Equal(new[] { "Core_InvalidCertificate_Fail" }, result.ErrorIds);
         Assert.Contains("127.0.0.1", result.Streams.Error[0].ToString());
         Assert.Contains(Thumbprint, result.Streams.Error[0].ToString());
      }

      /// <summary>
      /// Warn gives one warning and Unset gives two, and Ignore connects with none. Every row
      /// connects with no error. Take(1) checks the thumbprint in the first warning only, and
      /// passes vacuously for Ignore.
      /// </summary>
      [Theory]
      [InlineData("Warn", 1)]
      [InlineData("Unset", 2)]
      [InlineData("Ignore", 0)]
      public void WarnUnsetAndIgnoreConnect(string action, int warnings)
      {
         var result = Run(NewSession(), $"& $SetConfig -InvalidCertificateAction {action} -Scope Session -Confirm:$false | Out-Null; " + Connect);

         Assert.Single(result.Output);
         Assert.Empty(result.ErrorIds);
         Assert.Equal(warnings, result.Warnings.Length);
         Assert.All(result.Warnings.Take(1), w => Assert.Contains(Thumbprint, w));
      }

      [Fact]
      public void PromptDenyFails()
      {
         // 'D' denies at the prompt, which ends the connect with the same error id as Fail.
         Host.Answer = 'D';
         var result = Run(NewSession(), "& $SetConfig -InvalidCertificateAction Prompt -Scope Session -Confirm:$false | Out-Null; " + Connect);

         Assert.Empty(result.Output);
         Assert.Equal(new[] { "Core_InvalidCertificate_Fail" }, result.ErrorIds);
      }

      [Fact]
      public void PromptAcceptOnceTrustsForTheSessionOnly()
      {
         // With 'O', a second connect in the same runspace asks nothing, so Prompts stays at 1. A
         // new session asks again, bringing the count to 2.
         Host.Answer = 'O';
         const string script = "& $SetConfig -InvalidCertificateAction Prompt -Scope Session -Confirm:$false | Out-Null; " + Connect;
         var session = NewSession();

         Assert.Single(Run(session, script).Output);
         Assert.Single(Run(session, Connect).Output);
         Assert.Equal(1, Host.Prompts);
         Assert.Single(Run(NewSession(), script).Output);
         Assert.Equal(2, Host.Prompts);
      }

      [Fact]
      public void PromptAcceptPermanentlyTrustsInLaterSessions()
      {
         // With 'P', the second session connects without a prompt or a warning, so Prompts stays
         // at 1 across both sessions.
         Host.Answer = 'P';
         const string script = "& $SetConfig -InvalidCertificateAction Prompt -Scope Session -Confirm:$false | Out-Null; " + Connect;

         Assert.Single(Run(NewSession(), script).Output);
         var later = Run(NewSession(), script);

         Assert.Single(later.Output);
         Assert.Equal(1, Host.Prompts);
         Assert.Empty(later.Warnings);
      }
   }
}
