/*
 * Tests rules that the module's cmdlets share. These cover how -Server names with wildcards pick
 * connected servers, and how a failure on one server leaves the other server's results. They also
 * cover how the default servers stand in when -Server is left out, how Uids given as -Id resolve,
 * and how names that match no object, several objects, or arrive from the pipeline are handled.
 * Names reduces each object to the server in its Uid, so results from both servers compare as one
 * sorted list.
 */
using System.Linq;
using System.Text.RegularExpressions;
using EvteTo.VimAutomation.Sdk.Types.V1;
using EvteTo.VimAutomation.ViCore.Interop.V1;
using Xunit;

namespace EvteTo.VimAutomation.Tests
{
   /// <summary>
   /// The rules of the base pipeline, through the module's sequential Get-VMHostPciDevice and
   /// parallel Get-Datacenter (the hosts of both test servers hold PCI devices and a datacenter Lab),
   /// and of names and Uids given for objects.
   /// </summary>
   public class FrameworkTests : TestSession
   {
      // The servers of the objects written, read from their Uids.
      private string[] Names(Result result) => result.Output
         .Select(o => Regex.Match(((VIObjectCore)o.BaseObject).Uid, "@(.*?):").Groups[1].Value)
         .Distinct().OrderBy(n => n).ToArray();

      /// <summary>
      /// LOCAL* picks localhost regardless of case. A wildcard that matches no server gives an
      /// empty result, unlike the literal name in the next test.
      /// </summary>
      [Theory]
      [InlineData("127.*", new[] { "127.0.0.1" })]
      [InlineData("LOCAL*,127.0.0.1", new[] { "127.0.0.1", "localhost" })]
      [InlineData("none*", new string[0])]
      public void ServerNamesWithWildcardsBecomeServers(string names, string[] expected)
      {
         var session = NewSession();
         Run(session, Connect + ";" + ConnectLocalhost);

         Assert.Equal(expected, Names(Run(session, "Get-VMHostPciDevice -Server " + names)));
      }

      [Fact]
      public void AServerNameThatMatchesNothingStopsTheCommand()
      {
         var session = NewSession();
         Run(session, Connect);

         // A literal server name that matches nothing writes no output at all, not even for the
         // connected server.
         var result = Run(session, "Get-VMHostPciDevice -Server nosuchserver");

         Assert.Empty(result.Output);
         // Single requires exactly one error record, and that record must name the server.
         Assert.Contains("nosuchserver", result.Streams.Error.Single().ToString());
      }

      [Theory]
      [InlineData("Get-VMHostPciDevice")]
      [InlineData("Get-Datacenter Lab")]
      public void AnErrorOnOneServerIsNonTerminating(string command)
      {
         var session = NewSession();
         var servers = Run(session, Connect + ";" + ConnectLocalhost).Output;

         // The server ends the session of 127.0.0.1, so the work fails there alone.
         ((VIObjectCoreInterop)servers[0].BaseObject).Client.VimClient.Logout();
         var result = Run(session, command);

         // Only localhost's objects come back, and the one error is NotAuthenticated. This holds
         // for both the sequential and the parallel cmdlet.
         Assert.Equal(new[] { "localhost" }, Names(result));
         Assert.Equal(new[] { "Core_VimService_NotAuthenticated" }, result.ErrorIds);
      }

      [Theory]
      [InlineData("Get-VMHostPciDevice")]
      [InlineData("Get-Datacenter Lab")]
      public void WithoutServerTheDefaultServersAreUsed(string command)
      {
         var session = NewSession();
         // Before any connect, the command fails with NotConnectedError.
         Assert.Equal(new[] { "Core_BaseCmdlet_NotConnectedError" }, Run(session, command).ErrorIds);

         Run(session, Connect + ";" + ConnectLocalhost);

         Assert.Equal(new[] { "127.0.0.1", "localhost" }, Names(Run(session, command)));
         // The assertion shows that $global:DefaultVIServers[0] is localhost, the server connected
         // second.
         Assert.Equal(new[] { "localhost" }, Names(Run(session, command + " -Server $global:DefaultVIServers[0]")));
      }

      /// <summary>
      /// Uids read from objects in the same session are accepted as -Id by each of these cmdlets,
      /// with no error.
      /// </summary>
      [Theory]
      [InlineData("Get-VMHost -Id (Get-VMHost solo.lab).Uid", "solo.lab")]
      [InlineData("Get-VMHostNetworkAdapter -Id (Get-VMHostNetworkAdapter -VMHost solo.lab -Name vmk0).Uid", "vmk0")]
      [InlineData("Get-VMHostHardware -Id (Get-VMHost solo.lab).Uid -SkipCACheck", "solo.lab")]
      public void UidsGivenAsIdsNameTheirObjects(string command, string name)
      {
         var session = NewSession();
         Run(session, Connect);

         var result = Run(session, command + " | % Name");

         Assert.Equal(new[] { name }, result.Output.Select(o => (string)o.BaseObject));
         Assert.Empty(result.ErrorIds);
      }

      // vSwitch0 is on two hosts; app01 waits on a question.
      [Theory]
      [InlineData("New-VirtualPortGroup -VirtualSwitch nosuch -Name X", "", "Could not find VirtualSwitch with name 'nosuch'.")]
      [InlineData("New-VirtualPortGroup -VirtualSwitch vSwitch0 -Name X", "", "The name 'vSwitch0' stands for more than one VirtualSwitch")]
      [InlineData("Get-VMQuestion -VM nosuchvm, app01 | % Id", "vm-2-question-1", "Could not find VirtualMachine with name 'nosuchvm'.")]
      [InlineData("Get-VMQuestion -VM nosuchvm", "", "Could not find VirtualMachine with name 'nosuchvm'.")]
      [InlineData("Get-View -VIObject solo-vm, nosuch | % Name", "solo-vm", "DistributedPortGroup with name 'nosuch'.")]
      public void NamesThatMatchNoneOrSeveralObjectsAreReported(string command, string output, string error)
      {
         var session = NewSession();
         Run(session, Connect);

         var result = Run(session, command);

         // string.Join turns each object into text, so an empty expected string means no output at
         // all.
         Assert.Equal(output, string.Join(",", result.Output));
         // Single requires that exactly one error is written. In the Get-View row, the missing
         // name is reported as a DistributedPortGroup.
         Assert.Contains(error, result.Streams.Error.Single().ToString());
      }

      // -VM and -Template of the device getters, -VM and -VMHost of Get-VMStartPolicy take names from the pipeline;
      // an empty list given to one of them leaves the other's objects to work on. solo.lab starts solo-vm.
      [Theory]
      [InlineData("'solo-vm', 'tpl01' | Get-HardDisk | % { $_.Parent.Name + ' ' + $_.Name }", "solo-vm Hard disk 1,solo-vm Hard disk 2,tpl01 Hard disk 1", null)]
      [InlineData("'solo.lab' | Get-VMStartPolicy | % VMId", "VirtualMachine-vm-1", null)]
      [InlineData("Get-NetworkAdapter -VM solo-vm -Template @() | % Name", "Network adapter 1", null)]
      [InlineData("'nosuchvm' | Get-HardDisk", "", "Could not find VirtualMachine, Template with name 'nosuchvm'.")]
      public void APipedNameGoesToTheParameterThatFindsIt(string command, string output, string error)
      {
         var session = NewSession();
         Run(session, Connect);

         var result = Run(session, command);

         Assert.Equal(output, string.Join(",", result.Output));
         // A null error means that the error stream must be empty.
         Assert.Equal(error == null ? new string[0] : new[] { error }, result.Streams.Error.Select(e => e.ToString()));
      }
   }
}
