using System.Linq;
using System.Text.RegularExpressions;
using EvteTo.VimAutomation.Sdk.Types.V1;
using EvteTo.VimAutomation.ViCore.Interop.V1;
using Xunit;

namespace EvteTo.VimAutomation.Tests
{
   /// <summary>
   /// The rules of the base pipeline, through the module's parallel commands and a sequential
   /// command shaped like the module's (TestCmdlets.cs).
   /// </summary>
   public class FrameworkTests : TestSession
   {
      // The server of each object written: the name itself, or the server in the object's Uid.
      private string[] Names(Result result) => result.Output
         .Select(o => o.BaseObject as string ?? Regex.Match(((VIObjectCore)o.BaseObject).Uid, "@(.*):").Groups[1].Value)
         .OrderBy(n => n).ToArray();

      [Theory]
      [InlineData("127.*", new[] { "127.0.0.1" })]
      [InlineData("LOCAL*,127.0.0.1", new[] { "127.0.0.1", "localhost" })]
      [InlineData("none*", new string[0])]
      public void ServerNamesWithWildcardsBecomeServers(string names, string[] expected)
      {
         var session = NewSession();
         Run(session, Connect + ";" + ConnectLocalhost);

         Assert.Equal(expected, Names(Run(session, "Get-TestServerName -Server " + names)));
      }

      [Fact]
      public void AServerNameThatMatchesNothingStopsTheCommand()
      {
         var session = NewSession();
         Run(session, Connect);

         var result = Run(session, "Get-TestServerName -Server nosuchserver");

         Assert.Empty(result.Output);
         Assert.Contains("nosuchserver", result.Streams.Error.Single().ToString());
      }

      [Fact]
      public void AnErrorOnOneServerIsNonTerminating()
      {
         var session = NewSession();
         var servers = Run(session, Connect + ";" + ConnectLocalhost).Output;

         var result = Run(session, "Get-TestServerName -FailOn 127.0.0.1");
         Assert.Equal(new[] { "localhost" }, Names(result));
         Assert.Equal(new[] { "Test_Failure" }, result.ErrorIds);

         // The server ends the session of 127.0.0.1, so the parallel work fails there alone.
         ((VIObjectCoreInterop)servers[0].BaseObject).Client.VimClient.Logout();
         result = Run(session, "Get-Datacenter");
         Assert.Equal(new[] { "localhost" }, Names(result));
         Assert.Equal(new[] { "Core_VimService_NotAuthenticated" }, result.ErrorIds);
      }

      [Theory]
      [InlineData("Get-TestServerName")]
      [InlineData("Get-Datacenter Lab")]
      public void WithoutServerTheDefaultServersAreUsed(string command)
      {
         var session = NewSession();
         Assert.Equal(new[] { "Core_BaseCmdlet_NotConnectedError" }, Run(session, command).ErrorIds);

         Run(session, Connect + ";" + ConnectLocalhost);

         Assert.Equal(new[] { "127.0.0.1", "localhost" }, Names(Run(session, command)));
         Assert.Equal(new[] { "localhost" }, Names(Run(session, command + " -Server $global:DefaultVIServers[0]")));
      }

      [Fact]
      public void UidsGivenAsIdsNameTheirObjects()
      {
         var session = NewSession();
         Run(session, Connect);

         var result = Run(session, "Get-VMHost -Id (Get-VMHost solo.lab).Uid | % Name");

         Assert.Equal(new[] { "solo.lab" }, Names(result));
         Assert.Empty(result.ErrorIds);
      }
   }
}
