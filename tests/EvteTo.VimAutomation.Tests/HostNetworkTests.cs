/*
 * Tests the host networking and storage cmdlets. This covers creating and changing standard
 * switches, port groups, and NFS or VMFS datastores, along with security policies, network
 * adapters, SCSI LUNs and their paths. It also covers the errors when a change is refused or a
 * target is not found or not reachable. Most tests run in a runspace from Connected. The written
 * objects are compared as text built by ForEach-Object blocks that join property values with
 * spaces. Theories pair each command with its expected line or error id, so a change in a message
 * id or a property value fails a single row.
 */
using System.Linq;
using System.Management.Automation.Runspaces;
using Xunit;

namespace EvteTo.VimAutomation.Tests
{
   /// <summary>
   /// The hosts' networking and storage cmdlets on the hosts of test-inventory.xml (solo.lab and node01.lab hold
   /// switches, NICs and LUNs; node01.lab uplinks to DSwitch01), and the rules they rest on: what the host supports,
   /// values not given, the port groups' inherited settings, the preferred path and round-robin checks, and what is not
   /// found.
   /// </summary>
   public class HostNetworkTests : TestSession
   {
      /// <summary>
      /// Gets the 'VM Network' port group object through its security policy. It is reused as a
      /// pipeline source and as the $_ of ChangesThatCannotBeMadeAreReported.
      /// </summary>
      private const string VmNetwork = "(Get-SecurityPolicy -VirtualPortGroup 'VM Network').VirtualPortGroup";
      /// <summary>
      /// Prints forged transmits and MAC changes, each followed by its inherited flag, as four
      /// words such as True True True False.
      /// </summary>
      private const string PortGroupPolicy = "% { \"$($_.ForgedTransmits) $($_.ForgedTransmitsInherited) $($_.MacChanges) $($_.MacChangesInherited)\" }";

      /// <summary>
      /// Gives each test a new runspace already connected by Connect, so changes made by one test
      /// never reach another.
      /// </summary>
      private Runspace Connected()
      {
         var session = NewSession();
         Run(session, Connect);
         return session;
      }

      private static string[] Lines(Result result) => result.Output.Select(o => o.ToString()).ToArray();

      /// <summary>
      /// Sorting is used where results come from several hosts, whose order is not asserted.
      /// </summary>
      private static string[] Sorted(Result result) => Lines(result).OrderBy(line => line).ToArray();

      [Fact]
      public void NewVirtualSwitchCreatesASwitchThatIsThenFoundByName()
      {
         // The -Nic array is joined with spaces inside the interpolated string, which is why
         // vmnic1 vmnic2 appears as two words.
         var result = Run(Connected(), "New-VirtualSwitch -VMHost solo.lab -Name vSwitch1 -NumPorts 32 -Nic vmnic1, vmnic2 -Mtu 9000 -Confirm:$false | " +
            "% { \"$($_.Name) $($_.NumPorts) $($_.Mtu) $($_.Nic)\" }; Get-SecurityPolicy -VirtualSwitch vSwitch1 | % { $_.VirtualSwitch.VMHost.Name }");

         Assert.Equal(new[] { "vSwitch1 32 9000 vmnic1 vmnic2", "solo.lab" }, Lines(result));
      }

      [Fact]
      public void NewVirtualPortGroupCreatesAPortGroupOnTheSwitch()
      {
         // The positional values solo.lab and vs1 create the switch on which the port group is
         // then made.
         var result = Run(Connected(), "New-VirtualSwitch solo.lab vs1 -Confirm:$false | Out-Null; " +
            "New-VirtualPortGroup -VirtualSwitch vs1 -Name Lab -VLanId 10 -Confirm:$false | % { \"$($_.Name) $($_.VLanId) $($_.VirtualSwitch)\" }; " +
            "Get-SecurityPolicy -VirtualPortGroup Lab | % { $_.VirtualPortGroup.Name }");

         Assert.Equal(new[] { "Lab 10 vs1", "Lab" }, Lines(result));
      }

      [Fact]
      public void NewDatastoreCreatesNfsAndVmfsDatastoresThatAreThenFoundByName()
      {
         // Get-VMHost -Datastore iso, vmfs2 writes solo.lab once, even though both datastores are
         // on it.
         var result = Run(Connected(), "New-Datastore -VMHost solo.lab -Name iso -Nfs -NfsHost nfs01.lab -Path /iso -Confirm:$false | % Name; " +
            "New-Datastore solo.lab vmfs2 -Vmfs -Path naa.02 -Confirm:$false | % Name; Get-VMHost -Datastore iso, vmfs2 | % Name");

         Assert.Equal(new[] { "iso", "vmfs2", "solo.lab" }, Lines(result));
      }

      [Fact]
      public void SetVirtualSwitchChangesTheSwitchesOfTheName()
      {
         // vSwitch0 exists on two hosts, so the name changes both. Values not given stay as they
         // were: 128 ports and vmnic0.
         var result = Run(Connected(), "Set-VirtualSwitch -VirtualSwitch vSwitch0 -Mtu 9000 -Confirm:$false | % { \"$($_.VMHost) $($_.NumPorts) $($_.Mtu) $($_.Nic)\" }");

         Assert.Equal(new[] { "node01.lab 128 9000 vmnic0", "solo.lab 128 9000 vmnic0" }, Sorted(result));
      }

      [Fact]
      public void SetVirtualPortGroupRenamesThePortGroupAndItsAdaptersFollow()
      {
         // After the rename, Get-VMHostNetworkAdapter -PortGroup Guests finds the adapter under
         // the new name, and VLAN 5 is kept.
         var result = Run(Connected(), VmNetwork + " | Set-VirtualPortGroup -Name Guests -Confirm:$false | % { \"$($_.Name) $($_.VLanId)\" }; " +
            "Get-VMHostNetworkAdapter -PortGroup Guests -Console | % PortGroupName");

         Assert.Equal(new[] { "Guests 5", "Guests" }, Lines(result));
      }

      [Fact]
      public void GetSecurityPolicyGetsThePolicyInForceOfAPortGroup()
      {
         var result = Run(Connected(), "Get-SecurityPolicy -VirtualPortGroup 'VM Network' | " +
            "% { \"$($_.AllowPromiscuous) $($_.AllowPromiscuousInherited) $($_.ForgedTransmits) $($_.ForgedTransmitsInherited)\" }");

         // AllowPromiscuous is inherited from the switch, while ForgedTransmits is the port
         // group's own False.
         Assert.Equal(new[] { "False True False False" }, Lines(result));
      }

      [Fact]
      public void SetSecurityPolicyChangesTheSwitchesPolicies()
      {
         // Both vSwitch0 policies, one per host, are piped and changed.
         var result = Run(Connected(), "Get-SecurityPolicy -VirtualSwitch vSwitch0 | Set-SecurityPolicy -AllowPromiscuous $true -Confirm:$false | " +
            "% { \"$($_.VirtualSwitch.VMHost) $($_.AllowPromiscuous)\" }");

         Assert.Equal(new[] { "node01.lab True", "solo.lab True" }, Sorted(result));
      }

      [Fact]
      public void GetVMHostNetworkAdapterGetsTheAdaptersOfTheReachableHosts()
      {
         var result = Run(Connected(), "Get-VMHostNetworkAdapter | % { \"$($_.VMHost) $($_.Name)\" }");

         Assert.Equal(new[] { "node01.lab vmk0", "node01.lab vmk1", "node01.lab vmnic0", "node01.lab vmnic1",
            "solo.lab vmk0", "solo.lab vmnic0", "solo.lab vmnic1", "solo.lab vmnic2", "solo.lab vswif0" }, Sorted(result));
      }

      [Fact]
      public void GetScsiLunGetsTheLunsOfAHostWithTheirPolicies()
      {
         var result = Run(Connected(), "Get-ScsiLun -VMHost solo.lab | % { \"$($_.CanonicalName) $($_.MultipathPolicy) $($_.CommandsToSwitchPath) $($_.BlocksToSwitchPath)\" }");

         // Empty properties print as nothing between spaces, which gives the trailing spaces on
         // the Fixed and MostRecentlyUsed LUNs. Only the round-robin naa.02 holds the 1000 command
         // and 2048 block limits.
         Assert.Equal(new[] { "naa.01 Fixed  ", "naa.02 RoundRobin 1000 2048", "naa.03 MostRecentlyUsed  " }, Lines(result));
      }

      [Fact]
      public void GetScsiLunPathGetsThePathsOfALun()
      {
         // Index 0 is naa.01. Its two paths are one active preferred path and one standby path.
         var result = Run(Connected(), "(Get-ScsiLun solo.lab)[0] | Get-ScsiLunPath | % { \"$($_.ScsiLun) $($_.Name) $($_.State) $($_.Preferred)\" }");

         Assert.Equal(new[] { "naa.01 vmhba1:C0:T0:L1 Active True", "naa.01 vmhba2:C0:T0:L1 Standby False" }, Lines(result));
      }

      [Fact]
      public void SetScsiLunSetsThePolicyWithAPreferredPathNamedInTheLun()
      {
         // Index 1 is the round-robin naa.02. Switching it to Fixed with the second path preferred
         // leaves vmhba1 not preferred.
         var result = Run(Connected(), "(Get-ScsiLun solo.lab)[1] | Set-ScsiLun -MultipathPolicy Fixed -PreferredPath vmhba2:C0:T0:L2 -Confirm:$false | " +
            "Get-ScsiLunPath | % { \"$($_.ScsiLun.MultipathPolicy) $($_.Name) $($_.Preferred)\" }");

         Assert.Equal(new[] { "Fixed vmhba1:C0:T0:L2 False", "Fixed vmhba2:C0:T0:L2 True" }, Lines(result));
      }

      [Fact]
      public void SetScsiLunPathTakesAPathDownAndBringsOneUpAsPreferred()
      {
         // $paths[0] is the active preferred path. Disabling it and activating the standby path
         // with -Preferred swaps their roles.
         var result = Run(Connected(), "$paths = (Get-ScsiLun solo.lab)[0] | Get-ScsiLunPath; " +
            "$paths[0] | Set-ScsiLunPath -Active $false -Confirm:$false | % { \"$($_.Name) $($_.State)\" }; " +
            "$paths[1] | Set-ScsiLunPath -Active $true -Preferred -Confirm:$false | % { \"$($_.Name) $($_.State) $($_.Preferred)\" }");

         Assert.Equal(new[] { "vmhba1:C0:T0:L1 Disabled", "vmhba2:C0:T0:L1 Active True" }, Lines(result));
      }

      /// <summary>
      /// On solo.lab, Kerberos and several NFS hosts each need NFS 4.1, and both together pass with
      /// -FileSystemVersion 4.1. node01.lab refuses NFS 4.1 and VMFS 5. Version 5.1 is invalid, and
      /// block size 2 is not supported. naa.01 is in use, /vms is not found on nfs01.lab, and
      /// paris01 is not connected.
      /// </summary>
      [Theory]
      [InlineData("solo.lab", "-Nfs -NfsHost nfs01.lab -Path /iso -Kerberos", "Core_SharedParameterHelper_AssertAuthenticationMethodIsSupportedByFileSystem_NeedsNfs41")]
      [InlineData("solo.lab", "-Nfs -NfsHost nfs02.lab, 10.0.0.9 -Path /vms", "Core_SharedParameterHelper_AssertRemoteHostForNfsFileSystem_NeedsNfs41")]
      [InlineData("solo.lab", "-Nfs -NfsHost nfs02.lab, 10.0.0.9 -Path /vms -FileSystemVersion 4.1 -Kerberos", null)]
      [InlineData("node01.lab", "-Nfs -NfsHost nfs01.lab -Path /iso -FileSystemVersion 4.1", "Core_SharedParameterHelper_AssertFileSystemVersionIsSupportedByHost_NotSupported")]
      [InlineData("node01.lab", "-Vmfs -Path naa.02 -FileSystemVersion 5", "Core_SharedParameterHelper_AssertFileSystemVersionIsSupportedByHost_NotSupported")]
      [InlineData("solo.lab", "-Vmfs -Path naa.02 -FileSystemVersion 5.1", "Core_SharedParameterHelper_AssertFileSystemVersionIsSupportedByHost_InvalidVersion")]
      [InlineData("solo.lab", "-Vmfs -Path naa.02 -FileSystemVersion 5", null)]
      [InlineData("solo.lab", "-Vmfs -Path naa.02 -BlockSizeMB 2", "Core_SharedParameterHelper_AssertBlockSizeIsSupportedByHost_NotSupported")]
      [InlineData("solo.lab", "-Vmfs -Path naa.01", "Core_VimService_ResourceInUse")]
      [InlineData("solo.lab", "-Nfs -NfsHost nfs01.lab -Path /vms", "Core_VimService_NotFound")]
      [InlineData("paris01", "-Nfs -NfsHost nfs01.lab -Path /iso", "Core_VimService_HostNotConnected")]
      public void NewDatastoreChecksWhatTheHostSupports(string host, string arguments, string errorId)
      {
         var result = Run(Connected(), $"New-Datastore {host} ds {arguments} -Confirm:$false | % Name");

         // A row with no error id expects the datastore name ds and no errors. A row with an error
         // id expects no output and only that error.
         Assert.Equal(errorId == null ? new[] { "ds" } : new string[0], Lines(result));
         Assert.Equal(errorId == null ? new string[0] : new[] { errorId }, result.ErrorIds);
      }

      [Fact]
      public void AnNfsDatastoreOnMoreHostsIsOneDatastoreMountedOnEachWithOneObsoleteWarning()
      {
         var session = Connected();

         // Both hosts mount one datastore with one Id, which Get-Unique reduces to a single line.
         // The two host names follow, making 3 lines in all. The clash call gives a new NFS
         // datastore the name of the existing local1.
         var result = Run(session, "New-Datastore -VMHost solo.lab, node01.lab iso -Nfs -NfsHost nfs01.lab -Path /iso -Confirm:$false | % Id | Get-Unique; " +
            "Get-VMHost -Datastore iso | % Name");
         var clash = Run(session, "New-Datastore solo.lab local1 -Nfs -NfsHost nfs01.lab -Path /iso -Confirm:$false");

         Assert.Equal(3, result.Output.Count);
         // Skip(1) drops the Id line, and sorting makes the host order irrelevant.
         Assert.Equal(new[] { "node01.lab", "solo.lab" }, Lines(result).Skip(1).OrderBy(name => name));
         // Listing two hosts gives one warning about multiple values for VMHost, not one warning
         // per host.
         Assert.Single(result.Warnings, warning => warning.Contains("more than one value to the VMHost parameter"));
         Assert.Equal(new[] { "Core_VimService_DuplicateName" }, clash.ErrorIds);
      }

      /// <summary>
      /// Each row changes one value and reads back the rest. NumPorts 64 keeps MTU 1500 and vmnic0,
      /// and MacChanges false keeps ForgedTransmits True. CommandsToSwitchPath 5 keeps blocks at
      /// 2048, and -No*Switch sets both limits to 0. A new preferred path on naa.01 keeps the Fixed
      /// policy.
      /// </summary>
      [Theory]
      [InlineData("Set-VirtualSwitch -VirtualSwitch vSwitch0 -NumPorts 64 -Confirm:$false | % { \"$($_.VMHost) $($_.NumPorts) $($_.Mtu) $($_.Nic)\" }", "solo.lab 64 1500 vmnic0")]
      [InlineData("Set-VirtualSwitch " + VmNetwork + ".VirtualSwitch -Nic vmnic1 -Confirm:$false -WarningAction SilentlyContinue | % { \"$($_.VMHost) $($_.NumPorts) $($_.Nic)\" }", "solo.lab 128 vmnic1")]
      [InlineData("Get-SecurityPolicy -VirtualSwitch vSwitch0 | Set-SecurityPolicy -MacChanges $false -Confirm:$false | % { \"$($_.VirtualSwitch.VMHost) $($_.AllowPromiscuous) $($_.ForgedTransmits) $($_.MacChanges)\" }", "solo.lab False True False")]
      [InlineData(VmNetwork + " | Set-VirtualPortGroup -VLanId 0 -Confirm:$false | % { \"$($_.Name) $($_.VLanId)\" }", "VM Network 0")]
      [InlineData("(Get-ScsiLun solo.lab)[1] | Set-ScsiLun -CommandsToSwitchPath 5 -Confirm:$false | % { \"$($_.MultipathPolicy) $($_.CommandsToSwitchPath) $($_.BlocksToSwitchPath)\" }", "RoundRobin 5 2048")]
      [InlineData("(Get-ScsiLun solo.lab)[1] | Set-ScsiLun -NoCommandsSwitch -NoBlocksSwitch -CommandsToSwitchPath 0 -Confirm:$false | % { \"$($_.MultipathPolicy) $($_.CommandsToSwitchPath) $($_.BlocksToSwitchPath)\" }", "RoundRobin 0 0")]
      [InlineData("(Get-ScsiLun solo.lab)[0] | Set-ScsiLun -PreferredPath vmhba2:C0:T0:L1 -Confirm:$false | Get-ScsiLunPath | ? Preferred | % { \"$($_.ScsiLun.MultipathPolicy) $($_.Name)\" }", "Fixed vmhba2:C0:T0:L1")]
      public void ValuesNotGivenStayAsTheyAre(string command, string expected)
      {
         var result = Run(Connected(), command);

         // Only the last sorted line is compared. For the rows on both vSwitch0 hosts, that is the
         // solo.lab line, which sorts after node01.lab.
         Assert.Equal(expected, Lines(result).OrderBy(line => line).Last());
         Assert.Empty(result.ErrorIds);
      }

      [Fact]
      public void PortGroupSettingsFollowTheirSwitchUntilTheyAreTheirOwn()
      {
         var session = Connected();

         // Setting ForgedTransmitsInherited true and MacChangesInherited false makes MacChanges
         // the port group's own value. Once the switch turns both settings off, ForgedTransmits
         // follows it from True to False, while MacChanges stays True.
         var set = Run(session, "Get-SecurityPolicy -VirtualPortGroup 'VM Network' | Set-SecurityPolicy -ForgedTransmitsInherited $true " +
            "-MacChangesInherited $false -Confirm:$false | " + PortGroupPolicy);
         Run(session, "Get-SecurityPolicy -VirtualSwitch vSwitch0 | Set-SecurityPolicy -ForgedTransmits $false -MacChanges $false -Confirm:$false");
         var later = Run(session, "Get-SecurityPolicy -VirtualPortGroup 'VM Network' | " + PortGroupPolicy);

         Assert.Equal(new[] { "True True True False" }, Lines(set));
         Assert.Equal(new[] { "False True True False" }, Lines(later));
      }

      /// <summary>
      /// Each row runs with $_ as 'VM Network'. The refused changes are: a Set with nothing to
      /// change, a setting given together with its inherited flag, an existing name Management,
      /// VLAN 4096, a NIC already in use, and MTU 9001. In the last row, a port group is renamed
      /// and then changed through its old object, which the host no longer finds.
      /// </summary>
      [Theory]
      [InlineData("$_ | Set-VirtualPortGroup -Confirm:$false", "Core_SetVirtualPortGroup_TryValidateParameterList_OnBeginProcessing_InvalidArgument")]
      [InlineData("Get-SecurityPolicy -VirtualSwitch $_.VirtualSwitch | Set-SecurityPolicy -Confirm:$false", "Core_SharedParameterHelper_ValidateSetSecurityPolicy_NothingToSet")]
      [InlineData("Get-SecurityPolicy -VirtualPortGroup $_ | Set-SecurityPolicy -MacChanges $true -MacChangesInherited $true -Confirm:$false", "Core_SharedParameterHelper_ValidateSetPortGroupSecurityPolicy_SettingAndInherited")]
      [InlineData("New-VirtualPortGroup -VirtualSwitch $_.VirtualSwitch -Name Management -Confirm:$false", "Core_VimService_AlreadyExists")]
      [InlineData("New-VirtualPortGroup -VirtualSwitch $_.VirtualSwitch -Name Lab -VLanId 4096 -Confirm:$false", "Core_VimService_InvalidArgument")]
      [InlineData("New-VirtualSwitch solo.lab vSwitch9 -Nic vmnic0 -Confirm:$false", "Core_VimService_ResourceInUse")]
      [InlineData("New-VirtualSwitch solo.lab vSwitch9 -Mtu 9001 -Confirm:$false", "Core_VimService_InvalidArgument")]
      [InlineData("$_ | Set-VirtualPortGroup -Name Guests -Confirm:$false | Out-Null; $_ | Set-VirtualPortGroup -VLanId 1 -Confirm:$false", "Core_VimService_HostObjectNotFound")]
      public void ChangesThatCannotBeMadeAreReported(string command, string errorId)
      {
         var result = Run(Connected(), VmNetwork + " | % { " + command + " }");

         Assert.Equal(new[] { errorId }, result.ErrorIds);
      }

      [Theory]
      [InlineData("(Get-ScsiLun solo.lab)[0] | Set-ScsiLun -MultipathPolicy Fixed", "Core_SetScsiLun_TryValidateParameterList_PreferredPathNoSpecified")]
      [InlineData("(Get-ScsiLun solo.lab)[0] | Set-ScsiLun -MultipathPolicy RoundRobin -PreferredPath vmhba1:C0:T0:L1", "Core_SetScsiLun_TryValidateParameterList_InvalidMultipathPolicy")]
      [InlineData("(Get-ScsiLun solo.lab)[1] | Set-ScsiLun -NoCommandsSwitch -CommandsToSwitchPath 5", "Core_SetScsiLun_TryValidateParameterList_CommandsToSwitchCollision")]
      [InlineData("(Get-ScsiLun solo.lab)[1] | Set-ScsiLun -NoBlocksSwitch -BlocksToSwitchPath 5", "Core_SetScsiLun_TryValidateParameterList_BlocksToSwitchCollision")]
      [InlineData("(Get-ScsiLun solo.lab)[2] | Set-ScsiLun -BlocksToSwitchPath 5", "Core_VimService_InvalidArgument")]
      [InlineData("(Get-ScsiLun solo.lab)[0] | Set-ScsiLun -PreferredPath vmhba1:C0:T0:L2", "Core_VimService_NotFound")]
      [InlineData("(Get-ScsiLun solo.lab)[0] | Set-ScsiLun -PreferredPath (Get-ScsiLun -Server localhost | Get-ScsiLunPath)", "Core_SetScsiLun_GetPreferredPath_PathFromDifferentServer")]
      [InlineData("(Get-ScsiLun solo.lab)[2] | Get-ScsiLunPath | ? State -eq Dead | Set-ScsiLunPath -Active $true", "Core_VimService_InvalidState")]
      public void PreferredPathsAndRoundRobinLimitsAreChecked(string command, string errorId)
      {
         // Both servers are connected so that one row can offer a path from localhost's LUN as the
         // preferred path of a LUN on 127.0.0.1.
         var session = NewSession();
         Run(session, Connect + ";" + ConnectLocalhost);

         // -Confirm:$false is appended to every row. The rows cover Fixed without a preferred
         // path, RoundRobin with one, a No*Switch flag paired with its count, and a block limit on
         // the non-round-robin naa.03. They also cover a path absent from the LUN, a path from
         // another server, and an attempt to activate a dead path.
         var result = Run(session, command + " -Confirm:$false");

         Assert.Equal(new[] { errorId }, result.ErrorIds);
      }

      /// <summary>
      /// -VMKernel and -Console together return both kinds. vSwitch0 spans both hosts, DSwitch01
      /// gives only node01.lab's adapters, and -Id accepts both a short Id and a full Uid.
      /// </summary>
      [Theory]
      [InlineData("-VMHost solo.lab -Physical", new[] { "solo.lab vmnic0", "solo.lab vmnic1", "solo.lab vmnic2" })]
      [InlineData("-VMKernel -Console -VMHost solo.lab", new[] { "solo.lab vmk0", "solo.lab vswif0" })]
      [InlineData("-VirtualSwitch vSwitch0", new[] { "node01.lab vmk0", "node01.lab vmnic0", "solo.lab vmk0", "solo.lab vmnic0", "solo.lab vswif0" })]
      [InlineData("-VirtualSwitch DSwitch01", new[] { "node01.lab vmk1", "node01.lab vmnic1" })]
      [InlineData("-PortGroup 'VM Network'", new[] { "solo.lab vmnic0", "solo.lab vswif0" })]
      [InlineData("-PortGroup DPortGroup01 -VMKernel", new[] { "node01.lab vmk1" })]
      [InlineData("vmk* -VMHost node01.lab", new[] { "node01.lab vmk0", "node01.lab vmk1" })]
      [InlineData("-Id PhysicalNic-vmnic2", new[] { "solo.lab vmnic2" })]
      [InlineData("-Id (Get-VMHostNetworkAdapter -VMHost node01.lab vmk1).Uid", new[] { "node01.lab vmk1" })]
      public void GetVMHostNetworkAdapterNarrowsByKindNameIdSwitchAndPortGroup(string arguments, string[] expected)
      {
         var result = Run(Connected(), "Get-VMHostNetworkAdapter " + arguments + " | % { \"$($_.VMHost) $($_.Name)\" }");

         Assert.Equal(expected, Sorted(result));
         Assert.Empty(result.ErrorIds);
      }

      /// <summary>
      /// found counts the objects still written beside the error. vmk* finds three adapters beside
      /// the missing nosuch, and solo.lab's three physical NICs are written despite node03.lab's
      /// state. Get-ScsiLun without -VMHost on this server writes nothing and asks for the
      /// parameter.
      /// </summary>
      [Theory]
      [InlineData("Get-VMHostNetworkAdapter vmk*, nosuch", 3, "Core_OutputHelper_ReportErrorIfNotFound_ObjectNotFound")]
      [InlineData("Get-VMHostNetworkAdapter -VMHost node03.lab, solo.lab -Physical", 3, "Core_SharedParameterHelper_VerifyVmHostState_InvalidState")]
      [InlineData("New-VirtualSwitch paris01 vSwitch9 -Confirm:$false", 0, "Core_VimService_HostNotConnected")]
      [InlineData("Get-ScsiLun", 0, "Core_BaseCmdlet_ViParameterMandatory")]
      public void WhatIsNotFoundOrNotReachableIsReported(string command, int found, string errorId)
      {
         var result = Run(Connected(), command);

         Assert.Equal(found, result.Output.Count);
         Assert.Equal(new[] { errorId }, result.ErrorIds);
      }

      [Fact]
      public void GetScsiLunTakesTheHostOfAServerThatHoldsOne()
      {
         var session = NewSession();
         Run(session, Connect + ";" + ConnectLocalhost);

         // localhost holds only other.lab, so Get-ScsiLun without -VMHost takes that host and
         // writes its LUN naa.99.
         Assert.Equal(new[] { "other.lab naa.99" }, Lines(Run(session, "Get-ScsiLun -Server localhost | % { \"$($_.VMHost) $($_.Name)\" }")));
      }
   }
}
