/*
 * Drives Get-EsxCli on solo.lab in its V2 form and in its default form. V2 methods are called
 * through Invoke with a hashtable or a CreateArgs object, while the default form takes positional
 * arguments. Each test connects a new session first. Changes are read back through Get-VMHost or
 * through the command's own output.
 */
using System.Linq;
using Xunit;

namespace EvteTo.VimAutomation.Tests
{
   /// <summary>
   /// Get-EsxCli on the command tree of the 127.0.0.1 server of test-inventory.xml, in both formats.
   /// </summary>
   public class EsxCliTests : TestSession
   {
      private static string[] Lines(Result result) => result.Output.Select(o => o.ToString()).ToArray();

      [Fact]
      public void GetEsxCliV2InvokesTheHostsMethodsByName()
      {
         var session = NewSession();
         Run(session, Connect);

         // The V2 command path system.hostname.get is reached by member access on the returned
         // object, and Invoke takes no arguments here.
         var result = Run(session, "(Get-EsxCli -VMHost solo.lab -V2).system.hostname.get.Invoke() | % { $_.HostName, $_.DomainName, $_.FullyQualifiedDomainName }");

         Assert.Equal(new[] { "solo", "lab", "solo.lab" }, Lines(result));
      }

      /// <summary>
      /// Each set call writes True before the name is read back. Setting only host keeps the domain
      /// lab. Setting only the domain gives solo.example.org. With three positional values, the
      /// name becomes other.net.
      /// </summary>
      [Theory]
      [InlineData("$e = Get-EsxCli solo.lab -V2; $a = $e.system.hostname.set.CreateArgs(); $a.host = 'alone'; $e.system.hostname.set.Invoke($a)", "alone.lab")]
      [InlineData("(Get-EsxCli solo.lab).system.hostname.set($null, 'example.org')", "solo.example.org")]
      [InlineData("(Get-EsxCli solo.lab).system.hostname.set('x', 'y', 'other.net')", "other.net")]
      public void BothFormatsChangeTheHostWithTheArgumentsGiven(string command, string name)
      {
         var session = NewSession();
         Run(session, Connect);

         var result = Run(session, command + "; (Get-VMHost -Location Lab -NoRecursion).Name");

         Assert.Equal(new[] { "True", name }, Lines(result));
      }

      [Theory]
      [InlineData("$e.system.maintenanceMode.set.Invoke(@{ enable = 'true' }); (Get-VMHost solo.lab).State", "True|Maintenance")]
      [InlineData("$e.network.nic.list.Invoke().Name", "vmnic0|vmnic1|vmnic2")]
      [InlineData("Get-VMHostService solo.lab | ? Key -eq ntpd | Start-VMHostService | Out-Null; $e.system.service.list.Invoke() | ? Running | % Key", "ntpd|TSM-SSH|vpxa")]
      [InlineData("$e.system.maintenanceMode.set.Invoke()", "needs the argument 'enable'")]
      [InlineData("$e.system.hostname.set.Invoke(@{ name = 'x' })", "has no argument 'name'")]
      [InlineData("$e.system.hostname.set.Help()", "system.hostname.set: Changes the names.|Arguments:|   host (string, optional): Host name.")]
      [InlineData("$e.system.Help()", "system: System.|Namespaces:|   hostname: Names.|   service: Services.|   maintenanceMode: Maintenance.")]
      [InlineData("$e.system.hostname.set.CreateArgs()['fqdn']", "Unset, [string], optional")]
      public void AnswersComeFromTheHostArgumentsAreCheckedAndHelpComesFromTheTree(string command, string expected)
      {
         var session = NewSession();
         Run(session, Connect);

         var result = Run(session, "$e = Get-EsxCli solo.lab -V2; " + command);

         // Output lines are split at newlines and joined with the error texts using |. One
         // Contains check then covers multi-line help, lists and error messages alike, and the
         // expected strings use | wherever a line breaks.
         var text = string.Join("|", Lines(result).SelectMany(line => line.Split('\n')).Concat(result.Streams.Error.Select(e => e.ToString())));
         Assert.Contains(expected, text);
      }
   }
}
