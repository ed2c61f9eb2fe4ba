/*
 * Runs the SRM connect and disconnect cmdlets in PowerShell sessions that have already logged in
 * to a VI server, because Connect-SrmServer finds its servers through those connections. Each test
 * checks the returned server objects, the error ids of failed calls, and $global:DefaultSrmServers
 * to see which connections became defaults. Confirmation prompts go to the shared AnsweringHost,
 * so a test sets Host.Answer before a command that asks and reads Host.Prompts afterwards.
 */
using System.Linq;
using EvteTo.VimAutomation.ViCore.Types.V1.Srm;
using Xunit;

namespace EvteTo.VimAutomation.Tests
{
   /// <summary>
   /// Connect-SrmServer and Disconnect-SrmServer against the recovery servers of test-inventory.xml:
   /// localhost:443 is paired with 127.0.0.1 (remote site user "remote"), 127.0.0.1:9086 with localhost.
   /// </summary>
   public class SrmTests : TestSession
   {
      /// <summary>
      /// Script prefix that defines $cred and $remote as PSCredential objects built from
      /// SecureStrings. The trailing "; " lets a command be appended directly, and the variables
      /// exist only inside that one script run.
      /// </summary>
      private const string Credentials = "$cred = [pscredential]::new('tester', [Net.NetworkCredential]::new('', 'Test#Pass1').SecurePassword); " +
         "$remote = [pscredential]::new('remote', [Net.NetworkCredential]::new('', 'Remote#2').SecurePassword); ";

      /// <summary>
      /// Unwraps each output PSObject to its base object so results compare element by element with
      /// plain arrays; the boxed types must match, so a Count compares as int 0, not long.
      /// </summary>
      private static object[] Values(Result result) => result.Output.Select(o => o.BaseObject).ToArray();

      [Fact]
      public void ConnectLogsInToThePairedServerWithTheSessionAndMakesItADefault()
      {
         var session = NewSession();
         // The VI login must come first, or Connect-SrmServer has no server to pair with.
         Run(session, Connect);

         // One script yields two outputs: index 0 is the new server, index 1 is the only entry of
         // the default list.
         var result = Run(session, "Connect-SrmServer; $global:DefaultSrmServers");

         var server = (SrmServer)result.Output[0].BaseObject;
         Assert.Equal("localhost", server.Name);
         Assert.True(server.IsConnected);
         Assert.Equal("/SrmServer=tester@localhost:443/", server.Uid);
         // Same, not Equal: the default list holds the very object that was returned.
         Assert.Same(server, result.Output[1].BaseObject);
         // Out-Null discards the server object so the only output is the bool, which checks that
         // the global certificate validation callback is left unset after a connect.
         Assert.Equal(new object[] { true }, Values(Run(session, "Connect-SrmServer | Select-Object -First 1 | Out-Null; $null -eq [Net.ServicePointManager]::ServerCertificateValidationCallback")));
      }

      [Theory]
      [InlineData("Connect-SrmServer -User tester -Password wrong", "Core_ConnectivityService_Connect_InvalidLogin")]
      [InlineData("Connect-SrmServer -RemoteUser remote -RemotePassword wrong", "Core_ConnectivityService_Connect_InvalidLogin")]
      [InlineData("Connect-SrmServer localhost -Credential $cred -RemoteCredential $remote", null)]
      [InlineData("Connect-SrmServer localhost -User tester -Password 'Test#Pass1' -RemoteUser remote -RemotePassword 'Remote#2'", null)]
      [InlineData("Connect-SrmServer localhost -Credential $cred -User tester", "System.Exception")]
      [InlineData("Connect-SrmServer localhost -Credential $cred -RemoteCredential $remote -RemoteUser remote", "ConnectSrmServer_GetCredentials_BothCredentialAndUserOrPassSpecified")]
      [InlineData("Connect-SrmServer localhost -Credential $cred -RemoteUser remote", "ConnectSrmServer_GetRemoteCredentials_PartialRemoteCredentials")]
      public void CredentialCombinations(string command, string errorId)
      {
         var session = NewSession();
         Run(session, Connect);

         // On success this emits the IsConnected of the one server returned and then a default
         // count of 1. On failure nothing is returned or made default, so only 0 is emitted.
         var result = Run(session, Credentials + command + " | % IsConnected; $global:DefaultSrmServers.Count");

         // A null errorId marks a case that should succeed.
         Assert.Equal(errorId == null ? new object[] { true, 1 } : new object[] { 0 }, Values(result));
         // ErrorIds keeps only the part before the first comma of each id, so bare ids such as
         // "System.Exception" are compared.
         Assert.Equal(errorId == null ? new string[0] : new[] { errorId }, result.ErrorIds);
      }

      [Fact]
      public void ServerChoosesWhosePairedServersConnectAndNotDefaultLeavesThemOutOfTheDefaults()
      {
         var session = NewSession();
         // Both VI servers are connected, so -Server is what picks localhost's pairing, which is
         // the SRM endpoint on port 9086.
         Run(session, Connect + ";" + ConnectLocalhost);

         var result = Run(session, "Connect-SrmServer -Server localhost -NotDefault | % Uid; $global:DefaultSrmServers.Count");

         // -NotDefault keeps the new connection out of the defaults, hence a count of 0.
         Assert.Equal(new object[] { "/SrmServer=tester@127.0.0.1:9086/", 0 }, Values(result));
      }

      [Theory]
      [InlineData("", new[] { "Core_InvalidCertificate_Fail", "Core_SrmConnectivityService_Connect_TrustFailure" })]
      [InlineData(" -IgnoreCertificateErrors", new string[0])]
      public void AnUntrustedCertificateFailsTheConnectionUnlessIgnored(string flag, string[] errorIds)
      {
         var session = NewSession();
         Run(session, Connect);

         // $SetConfig holds the configuration cmdlet's name and & invokes it; at session scope,
         // Fail makes the untrusted certificate an error.
         var result = Run(session, "& $SetConfig -InvalidCertificateAction Fail -Scope Session -Confirm:$false | Out-Null; Connect-SrmServer" + flag);

         // Integer division: two expected errors give 1 - 1 = 0 outputs, and no errors give 1 - 0
         // = 1 output.
         Assert.Equal(1 - errorIds.Length / 2, result.Output.Count);
         Assert.Equal(errorIds, result.ErrorIds);
      }

      [Fact]
      public void DisconnectAsksThenLogsOutAndLeavesTheDefaults()
      {
         var session = NewSession();
         Run(session, Connect);
         // Kept so its IsConnected can be read after the later disconnect runs.
         var server = (SrmServer)Run(session, "Connect-SrmServer").Output[0].BaseObject;

         // 'N' selects the option whose label holds "&N", declining the disconnect.
         Host.Answer = 'N';
         Run(session, "Disconnect-SrmServer");
         Assert.True(server.IsConnected);
         Host.Answer = 'Y';
         var result = Run(session, "Disconnect-SrmServer; $global:DefaultSrmServers.Count");

         Assert.False(server.IsConnected);
         Assert.Equal(new object[] { 0 }, Values(result));
         // One prompt for each Disconnect-SrmServer run without -Confirm:$false.
         Assert.Equal(2, Host.Prompts);
      }

      [Fact]
      public void ASecondConnectSharesTheConnectionUntilItIsDisconnectedTwiceOrForced()
      {
         var session = NewSession();
         // The VI login is followed by two SRM connects to the same server, the second with
         // explicit user and password; both share one connection.
         Run(session, Connect + " | Out-Null; Connect-SrmServer | Out-Null; Connect-SrmServer localhost -User tester -Password 'Test#Pass1' | Out-Null");

         // One disconnect of a connection opened twice leaves it open, so the default still
         // reports true.
         var once = Run(session, "Disconnect-SrmServer localhost -Confirm:$false; $global:DefaultSrmServers.IsConnected");
         // After one more connect, -Force closes the connection however many connects share it, so
         // no defaults remain.
         var forced = Run(session, "Connect-SrmServer | Out-Null; Disconnect-SrmServer -Force -Confirm:$false; $global:DefaultSrmServers.Count");

         Assert.Equal(new object[] { true }, Values(once));
         Assert.Equal(new object[] { 0 }, Values(forced));
      }

      [Fact]
      public void DisconnectWithoutServerNeedsOneDefaultServer()
      {
         var session = NewSession();
         // With no connection at all, a disconnect without a server reports not connected.
         Assert.Equal(new[] { "Core_BaseCmdlet_NotConnectedError" }, Run(session, "Disconnect-SrmServer -Confirm:$false").ErrorIds);
         Run(session, Connect + ";" + ConnectLocalhost);

         // With both VI servers connected there are two SRM defaults, so a disconnect without a
         // server refuses to pick one and both stay connected, giving { true, true }.
         var result = Run(session, "Connect-SrmServer | Out-Null; Disconnect-SrmServer -Confirm:$false; $global:DefaultSrmServers.IsConnected");

         Assert.Equal(new[] { "Core_DisconnecSrmtServer_ServerNotSpecified" }, result.ErrorIds);
         Assert.Equal(new object[] { true, true }, Values(result));
      }
   }
}
