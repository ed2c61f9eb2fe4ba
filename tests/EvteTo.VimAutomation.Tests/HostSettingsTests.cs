/*
 * Drives the host-setting cmdlets by passing PowerShell script text to Run and checking the
 * Result: output lines, error ids, warnings and error texts. Each test gets its session from
 * Connected. Most scripts end in a ForEach-Object formatter, so each output object becomes one
 * string that can be compared exactly. Several tests run more than one script in the same session,
 * so a later read sees what an earlier script changed.
 */
using System.Linq;
using System.Management.Automation.Runspaces;
using Xunit;

namespace EvteTo.VimAutomation.Tests
{
   /// <summary>
   /// The host settings on the inventory of test-inventory.xml: host services, NTP and syslog servers,
   /// PCI devices, hardware, host profiles, VM start policies and alarm definitions, and the rules they
   /// rest on: the host of the context, conflicting parameters, settings left out stay as they are,
   /// names that match nothing, the certificate checks and the profile file's errors.
   /// </summary>
   public class HostSettingsTests : TestSession
   {
      /// <summary>
      /// Formatter appended to the start-policy scripts. It writes six fields separated by single
      /// spaces, so an empty StartOrder shows as two spaces in a row, as in "none  120 powerOff
      /// True 45".
      /// </summary>
      private const string Policy = " | ForEach-Object { '{0} {1} {2} {3} {4} {5}' -f $_.StartAction, $_.StartOrder, $_.StartDelay, $_.StopAction, $_.InheritStopActionFromHost, $_.StopDelay }";

      /// <summary>
      /// Returns a new session in which the Connect script has already run. The Result of that run
      /// is discarded, so a failed connect only shows up in the asserts that follow.
      /// </summary>
      private Runspace Connected()
      {
         var session = NewSession();
         Run(session, Connect);
         return session;
      }

      /// <summary>
      /// Keeps output order, so the asserts compare exact sequences and not sets.
      /// </summary>
      private static string[] Lines(Result result) => result.Output.Select(o => o.ToString()).ToArray();

      /// <summary>
      /// Joins the texts of every error record with newlines, so Assert.Contains can find a phrase
      /// in any of them. With no errors the result is an empty string.
      /// </summary>
      private static string Errors(Result result) => string.Join("\n", result.Streams.Error.Select(e => e.ToString()));

      [Fact]
      public void StartVMHostServiceStartsTheServicesOfGetVMHostService()
      {
         var session = Connected();
         // Formats each service as its key and its Running flag, e.g. "ntpd True".
         const string show = " | ForEach-Object { $_.Key + ' ' + $_.Running }";

         // Only ntpd is piped to Start-VMHostService. The second read lists every service of
         // solo.lab in the same session, so it shows that the start was kept.
         Assert.Equal(new[] { "ntpd True" }, Lines(Run(session, "Get-VMHostService solo.lab | Where-Object Key -eq ntpd | Start-VMHostService" + show)));
         Assert.Equal(new[] { "ntpd True", "TSM-SSH True", "vpxa True" }, Lines(Run(session, "Get-VMHostService -VMHost solo.lab" + show)));
      }

      [Fact]
      public void StopVMHostServiceStopsEachServiceThatItCan()
      {
         var session = Connected();

         // -Confirm:$false means no prompt is raised. The output is the keys of the services that
         // were actually stopped.
         var result = Run(session, "Get-VMHostService solo.lab | Stop-VMHostService -Confirm:$false | ForEach-Object Key");

         // vpxa cannot be stopped: it gives one InvalidState error and is left out of the output,
         // while ntpd and TSM-SSH still stop. The read that follows shows vpxa still running.
         Assert.Equal(new[] { "ntpd", "TSM-SSH" }, Lines(result));
         Assert.Equal(new[] { "Core_VimService_InvalidState" }, result.ErrorIds);
         Assert.Equal(new[] { "vpxa" }, Lines(Run(session, "Get-VMHostService solo.lab | Where-Object Running | ForEach-Object Key")));
      }

      [Fact]
      public void AHostLeftOutIsTheOneHostOfAConnectionElseItIsMissing()
      {
         var session = Connected();
         // With only the Connect session and no -VMHost, the call fails with the
         // mandatory-parameter error id.
         Assert.Equal(new[] { "Core_BaseCmdlet_ViParameterMandatory" }, Run(session, "Get-VMHostNtpServer").ErrorIds);

         // After ConnectLocalhost, the same call with no host gives ntp.other and no error.
         Run(session, ConnectLocalhost);
         var result = Run(session, "Get-VMHostNtpServer");

         Assert.Equal(new[] { "ntp.other" }, Lines(result));
         Assert.Empty(result.ErrorIds);
      }

      [Fact]
      public void GetVMHostNtpServerGetsTheServersOfEachHostAndReportsAHostItCannotReach()
      {
         var session = Connected();
         Run(session, ConnectLocalhost);

         var result = Run(session, "Get-VMHostNtpServer -VMHost solo.lab, paris01, other.lab");

         // The output is sorted before the compare because order across hosts is not asserted. One
         // of the three hosts gives the InvalidState error, and the servers of the other hosts
         // still come out.
         Assert.Equal(new[] { "ntp.other", "ntp1.lab", "ntp2.lab" }, Lines(result).OrderBy(n => n));
         Assert.Equal(new[] { "Core_SharedParameterHelper_VerifyVmHostState_InvalidState" }, result.ErrorIds);
      }

      [Fact]
      public void SetVMHostSysLogServerSetsTheEndpointsAndNullClearsThem()
      {
         var session = Connected();

         // Endpoints come back as given: host:port stays one string, and a bare address stays
         // without a port.
         Assert.Equal(new[] { "log1.lab:1514", "10.0.0.9" }, Lines(Run(session, "Set-VMHostSysLogServer -VMHost solo.lab -SysLogServer log1.lab:1514, 10.0.0.9")));
         var result = Run(session, "Set-VMHostSysLogServer udp://log2.lab solo.lab -SysLogServerPort 514");
         Assert.Equal(new[] { "udp://log2.lab:514" }, Lines(result));
         Assert.Contains(result.Warnings, w => w.Contains("SysLogServerPort parameter is obsolete"));
         // $null clears every endpoint, with no output and no error.
         result = Run(session, "Set-VMHostSysLogServer -VMHost solo.lab -SysLogServer $null");
         Assert.Empty(result.Output);
         Assert.Empty(result.ErrorIds);
      }

      [Theory]
      [InlineData("-SysLogServer a.lab, b.lab -SysLogServerPort 514", "goes with one syslog server only")]
      [InlineData("-SysLogServer a.lab:1514 -SysLogServerPort 514", "given both")]
      [InlineData("-SysLogServer $null -SysLogServerPort 514", "cannot go with a null SysLogServer")]
      [InlineData("-SysLogServer ''", "Specify each syslog server")]
      [InlineData("", "Specify each syslog server")]
      public void TheSysLogServerAndItsObsoletePortMustAgree(string parameters, string error)
      {
         // Every case gives no output and an error whose text contains the phrase. Leaving
         // -SysLogServer out entirely fails with the same text as an empty string.
         var result = Run(Connected(), "Set-VMHostSysLogServer -VMHost solo.lab " + parameters);

         Assert.Empty(result.Output);
         Assert.Contains(error, Errors(result));
      }

      [Theory]
      [InlineData("-VMHost solo.lab -Name *X710*", new[] { "0000:18:00.0 Ethernet X710 network_controller", "0000:18:00.1 Ethernet X710 network_controller" }, null)]
      [InlineData("-VMHost solo.lab -DeviceClass mass_storage_controller, display_controller", new[] { "0000:02:00.0 RAID 940 mass_storage_controller" }, null)]
      [InlineData("-Name nosuch, RAID*", new[] { "0000:02:00.0 RAID 940 mass_storage_controller" }, "'nosuch'")]
      [InlineData("-VMHost nosuch*", new string[0], null)]
      public void GetVMHostPciDeviceFiltersByNameAndClassAndReportsNamesNotFound(string parameters, string[] expected, string notFound)
      {
         // Formats each device as its id, name and class.
         var result = Run(Connected(), "Get-VMHostPciDevice " + parameters + " | ForEach-Object { '{0} {1} {2}' -f $_.Id, $_.Name, $_.DeviceClass }");

         // A name that matches nothing gives one ObjectNotFound error quoting it, as 'nosuch', and
         // the names that matched still come out. The wildcard host "nosuch*" gives neither output
         // nor error. When notFound is null, Contains looks for the empty string, which always
         // matches.
         Assert.Equal(expected, Lines(result));
         Assert.Equal(notFound == null ? new string[0] : new[] { "Core_OutputHelper_ReportErrorIfNotFound_ObjectNotFound" }, result.ErrorIds);
         Assert.Contains(notFound ?? "", Errors(result));
      }

      [Theory]
      [InlineData("Get-VMHostHardware -VMHost solo.lab", null, "CA check")]
      [InlineData("Get-VMHostHardware -VMHost solo.lab -SkipCACheck", "solo.lab SN-SOLO 1.2.3", null)]
      [InlineData("Get-VMHostHardware -Id HostSystem-host-1 -SkipCACheck", "solo.lab SN-SOLO 1.2.3", null)]
      [InlineData("Get-VMHostHardware -VMHost node01.lab -SkipCACheck", null, "CN check")]
      [InlineData("Get-VMHostHardware -VMHost node01.lab -SkipCACheck -SkipCNCheck", "node01.lab  ", null)]
      [InlineData("Get-VMHostHardware -VMHost node02.lab -SkipCACheck", null, "revocation check")]
      [InlineData("Get-VMHostHardware -VMHost node02.lab -SkipAllSslCertificateChecks", "node02.lab  ", null)]
      [InlineData("Get-VMHostHardware -VMHost paris01 -SkipAllSslCertificateChecks", null, "paris01 is Disconnected")]
      [InlineData("& $SetConfig -InvalidCertificateAction Ignore -Scope Session -Confirm:$false | Out-Null; Get-VMHostHardware -VMHost solo.lab", "solo.lab SN-SOLO 1.2.3", null)]
      [InlineData("New-Item -ItemType Directory $env:XDG_CONFIG_HOME/EvteTo/VimAutomation | Out-Null; " +
         "Set-Content $env:XDG_CONFIG_HOME/EvteTo/VimAutomation/trusted-certificates.txt 'solo.lab 01:02:03:04:05:06:07:08:09:0A:0B:0C:0D:0E:0F:10:11:12:13:14'; " +
         "Get-VMHostHardware -VMHost solo.lab", "solo.lab SN-SOLO 1.2.3", null)]
      public void GetVMHostHardwareChecksTheHostsCertificateUnlessTheChecksAreSkipped(string command, string expected, string error)
      {
         // solo.lab fails the CA check until -SkipCACheck is given. node01.lab then fails on CN
         // and node02.lab on revocation, until those checks are skipped too. The node hosts print
         // empty serial and BIOS fields, which gives trailing spaces. paris01 fails as
         // Disconnected even with every check skipped. A session-scope InvalidCertificateAction of
         // Ignore set through $SetConfig, or a trusted-certificates.txt entry for solo.lab under
         // XDG_CONFIG_HOME, also lets the read through.
         var result = Run(Connected(), command + " | ForEach-Object { '{0} {1} {2}' -f $_.Name, $_.SerialNumber, $_.BiosVersion }");

         Assert.Equal(expected == null ? new string[0] : new[] { expected }, Lines(result));
         // Exactly one error record when an error is expected, none otherwise.
         Assert.Equal(error == null ? 0 : 1, result.Streams.Error.Count);
         Assert.Contains(error ?? "", Errors(result));
      }

      [Fact]
      public void ImportVMHostProfileReadsTheFileOfTheCurrentLocation()
      {
         // Set-Location moves into XDG_CONFIG_HOME so that the relative web.vpf resolves there.
         // The output is the profile's name, description and reference host id, followed by the
         // stored profile text read back through Get-View.
         var result = Run(Connected(), "Set-Location $env:XDG_CONFIG_HOME; '<hostProfile/>' | Set-Content web.vpf; " +
            "Import-VMHostProfile web.vpf -Name Web -ReferenceHost solo.lab -Description 'Web hosts' | ForEach-Object { $_.Name, $_.Description, $_.ReferenceHostId }; " +
            "(Get-View -VIObject Web).ProfileConfigString");

         // Each line is trimmed, so whitespace around the read-back values does not count.
         Assert.Equal(new[] { "Web", "Web hosts", "HostSystem-host-1", "<hostProfile/>" }, Lines(result).Select(line => line.Trim()));
      }

      [Theory]
      [InlineData("web.vpf -Name Baseline", "Core_VimService_DuplicateName")]
      [InlineData("web.vpf -Name ('x' * 81)", "Core_VimService_InvalidName")]
      [InlineData("nosuch.vpf -Name Other", "FileNotFoundException")]
      [InlineData("bad.vpf -Name Other", "Core_VimService_RuntimeFault")]
      public void AProfileNeedsAReadableFileAndANewValidName(string parameters, string error)
      {
         // Both files are written first: web.vpf with a valid profile and bad.vpf with plain text.
         // Each case gives no output and one error id. Baseline gives DuplicateName, an
         // 81-character name gives InvalidName, a missing file gives FileNotFoundException, and
         // bad.vpf gives RuntimeFault.
         var result = Run(Connected(), "Set-Location $env:XDG_CONFIG_HOME; '<hostProfile/>' | Set-Content web.vpf; 'host profile' | Set-Content bad.vpf; " +
            "Import-VMHostProfile " + parameters);

         Assert.Empty(result.Output);
         Assert.Equal(new[] { error }, result.ErrorIds);
      }

      [Fact]
      public void SetVMStartPolicyChangesOnlyTheSettingsGiven()
      {
         var session = Connected();
         // The first read shows the one policy under solo.lab: powerOn, order 1, start delay 30,
         // guestShutdown, not inherited, and stop delay 90.
         Assert.Equal(new[] { "powerOn 1 30 guestShutdown False 90" }, Lines(Run(session, "Get-VMStartPolicy -VMHost solo.lab" + Policy)));

         // Only StopDelay changes, from 90 to 45; every other field stays.
         Assert.Equal(new[] { "powerOn 1 30 guestShutdown False 45" }, Lines(Run(session, "Get-VMStartPolicy solo-vm | Set-VMStartPolicy -StopDelay 45" + Policy)));
         // UnspecifiedStartOrder empties the order (hence the double space), and inheriting from
         // the host turns the start delay into 120 and the stop action into powerOff. StopDelay
         // keeps the 45 set by the previous script.
         Assert.Equal(new[] { "none  120 powerOff True 45" },
            Lines(Run(session, "Get-VMStartPolicy solo-vm | Set-VMStartPolicy -StartAction none -UnspecifiedStartOrder -InheritStartDelayFromHost -InheritStopActionFromHost" + Policy)));
         // A fresh read by -VM shows the same values, so the change was stored.
         Assert.Equal(new[] { "none  120 powerOff True 45" }, Lines(Run(session, "Get-VMStartPolicy -VM solo-vm" + Policy)));
      }

      [Theory]
      [InlineData("-StopAction suspend -InheritStopActionFromHost", "Core_SetVMStartPolicy_TryValidateParameterList_StopAction")]
      [InlineData("-StopDelay 10 -InheritStopDelayFromHost", "Core_SetVMStartPolicy_TryValidateParameterList_StopDelay")]
      [InlineData("-WaitForHeartBeat $false -InheritWaitForHeartbeatFromHost", "Core_SetVMStartPolicy_TryValidateParameterList_WaitForHeartBeat")]
      [InlineData("-StartDelay 10 -InheritStartDelayFromHost", "Core_SetVMStartPolicy_TryValidateParameterList_StartDelay")]
      [InlineData("-StartOrder 2 -StartAction none", "Core_SetVMStartPolicy_TryValidateParameterList_StartOrder")]
      [InlineData("-StartOrder 2 -UnspecifiedStartOrder", "Core_SetVMStartPolicy_TryValidateParameterList_StartOrder_UnspecifiedStartOrderCollision")]
      [InlineData("-StartOrder -1 -StartAction none", null)]
      public void ASettingAndItsInheritanceFromTheHostConflict(string parameters, string error)
      {
         // Each conflicting pair is rejected with its own error id and gives no output. StartOrder
         // -1 together with StartAction none is accepted and empties the order, leaving delay 30
         // and the stop settings as they were.
         var result = Run(Connected(), "Get-VMStartPolicy solo-vm | Set-VMStartPolicy " + parameters + Policy);

         Assert.Equal(error == null ? new[] { "none  30 guestShutdown False 90" } : new string[0], Lines(result));
         Assert.Equal(error == null ? new string[0] : new[] { error }, result.ErrorIds);
      }

      [Fact]
      public void SetAlarmDefinitionChangesTheSettingsGivenAndTheNextReadSeesThem()
      {
         var session = Connected();
         // Fields are joined with '|' because names and descriptions contain spaces.
         const string show = " | ForEach-Object { '{0}|{1}|{2}|{3}' -f $_.Name, $_.Description, $_.Enabled, $_.ActionRepeatMinutes }";

         // The wildcard matches 'Host state', which is renamed to 'Host connection' and disabled.
         // ActionRepeatMinutes stays at 5.
         Assert.Equal(new[] { "Host connection|Host connection|False|5" }, Lines(Run(session, "Set-AlarmDefinition 'Host st*' -Name 'Host connection' -Enabled $false" + show)));
         // A lookup by the new name works, and only the repeat minutes change, from 5 to 10.
         Assert.Equal(new[] { "Host connection|Host connection|False|10" }, Lines(Run(session, "Set-AlarmDefinition 'Host connection' -ActionRepeatMinutes 10" + show)));
         // The old name matches nothing after the rename, so there is no output.
         Assert.Empty(Run(session, "Set-AlarmDefinition 'Host state' -Enabled $true").Output);
      }

      [Theory]
      [InlineData("Set-AlarmDefinition 'Host state'", "Specify at least one")]
      [InlineData("Set-AlarmDefinition 'Host state' -Name 'VM CPU'", "already exists")]
      public void SetAlarmDefinitionNeedsASettingAndANewName(string command, string error)
      {
         // Giving no setting at all, or a new name already used by another alarm ('VM CPU'), gives
         // no output and an error text containing the phrase.
         var result = Run(Connected(), command);

         Assert.Empty(result.Output);
         Assert.Contains(error, Errors(result));
      }
   }
}
