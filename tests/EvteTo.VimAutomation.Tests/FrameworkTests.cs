using System.Linq;
using Xunit;

namespace EvteTo.VimAutomation.Tests
{
   /// <summary>
   /// The rules of the base pipeline, through commands shaped like the module's (TestCmdlets.cs).
   /// </summary>
   public class FrameworkTests : TestSession
   {
      private string[] Names(Result result) => result.Output.Select(o => (string)o.BaseObject).OrderBy(n => n).ToArray();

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

      [Theory]
      [InlineData("Get-TestServerName")]
      [InlineData("Get-TestServerNameParallel")]
      public void AnErrorOnOneServerIsNonTerminating(string command)
      {
         var session = NewSession();
         Run(session, Connect + ";" + ConnectLocalhost);

         var result = Run(session, command + " -FailOn 127.0.0.1");

         Assert.Equal(new[] { "localhost" }, Names(result));
         Assert.Equal(new[] { "Test_Failure" }, result.ErrorIds);
      }

      [Theory]
      [InlineData("Get-TestServerName")]
      [InlineData("Get-TestServerNameParallel")]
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
