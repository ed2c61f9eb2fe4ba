/*
 * Runs the virtual device cmdlets against solo-vm, app01, the template tpl01 and the snapshot
 * Base, then checks the output and the error ids. Connected opens a new session that has run the
 * Connect script. Names turns each device into parent/name, or keeps text as it is, without
 * changing order. List turns a comma-separated expectation into an array, so each InlineData case
 * can hold its arrays as one string. Tests that change devices either pass -Confirm:$false or set
 * Host.Answer and then check Host.Prompts.
 */
using System.Linq;
using System.Management.Automation.Runspaces;
using Xunit;

namespace EvteTo.VimAutomation.Tests
{
   /// <summary>
   /// The virtual devices of the VMs of test-inventory.xml: the getters, Get-ScsiController,
   /// New/Set/Remove-NetworkAdapter, Remove-CDDrive/FloppyDrive/HardDisk, and the rules they rest on:
   /// confirmation, the parent VM of an id, the disk's file, names and ids that match nothing.
   /// </summary>
   public class VirtualDeviceTests : TestSession
   {
      // The snapshot "Base" of solo-vm.
      private const string Snapshot = "$snapshot = (Get-View -Id VirtualMachine-vm-1).Snapshot.RootSnapshotList[0].Snapshot | Get-VIObjectByVIView; ";

      /// <summary>
      /// Joins an adapter's six settings into one string, which Names keeps as text. For example:
      /// "Network adapter 1 VM Network e1000e 00:50:56:00:00:99 False True".
      /// </summary>
      private const string Settings = "% { '{0} {1} {2} {3} {4} {5}' -f $_.Name, $_.NetworkName, $_.Type, $_.MacAddress, $_.Connected, $_.StartConnected }";

      private Runspace Connected()
      {
         var session = NewSession();
         Run(session, Connect);
         return session;
      }

      // A device as "parent/name"; text as it is.
      private static string[] Names(Result result) =>
         result.Output.Select(o => o.BaseObject as string ?? o.Properties["Parent"].Value + "/" + o.Properties["Name"].Value).ToArray();

      /// <summary>
      /// An empty string gives an empty array, not the single empty item Split would give. 'a,b'
      /// gives two items, so expected names must not contain commas.
      /// </summary>
      private static string[] List(string items) => items.Length == 0 ? new string[0] : items.Split(',');

      [Theory]
      [InlineData("Get-HardDisk -VM solo-vm", "solo-vm/Hard disk 1,solo-vm/Hard disk 2")]
      [InlineData("Get-HardDisk -Template tpl01 | % Filename", "[shared1] tpl01/tpl01.vmdk")]
      [InlineData("Get-CDDrive -VM solo-vm | % IsoPath", "[local1] iso/setup.iso")]
      [InlineData("Get-FloppyDrive -VM solo-vm, app01", "solo-vm/Floppy drive 1")]
      [InlineData("Get-NetworkAdapter -VM solo-vm, app01 | % { $_.NetworkName + ' ' + $_.Type }", "VM Network Vmxnet3,DPortGroup01 e1000e")]
      [InlineData("Get-HardDisk solo-vm -Name *2", "solo-vm/Hard disk 2")]
      public void GettersListTheDevicesOfTheirKind(string command, string expected)
      {
         // Names keep output order, so the order the getters write in is part of each expectation.
         // app01 adds nothing to the floppy case.
         Assert.Equal(List(expected), Names(Run(Connected(), command)));
      }

      [Theory]
      [InlineData("Get-ScsiController -VM solo-vm", "solo-vm/SCSI controller 0,solo-vm/SCSI controller 1")]
      [InlineData("Get-ScsiController -Template tpl01", "tpl01/SCSI controller 0")]
      [InlineData("Get-HardDisk -VM solo-vm -Name 'Hard disk 2' | Get-ScsiController | % { [string]$_.Type }", "VirtualLsiLogicSAS")]
      [InlineData("Get-ScsiController -VM solo-vm -Name *1", "solo-vm/SCSI controller 1")]
      [InlineData("Get-ScsiController -Id VirtualMachine-vm-1/1000", "solo-vm/SCSI controller 0")]
      [InlineData("Get-ScsiController -Id (Get-ScsiController -Template tpl01).Uid", "tpl01/SCSI controller 0")]
      [InlineData("Get-HardDisk -VM solo-vm | Get-ScsiController", "solo-vm/SCSI controller 0,solo-vm/SCSI controller 1")]
      public void GetScsiControllerFindsTheControllersOfParentsDisksAndIds(string command, string expected)
      {
         // Controllers are reached from a VM, a template, disks piped in, and ids of the form
         // parent id/key, and a controller's own Uid also works as an id. Both disks of solo-vm
         // piped in give both controllers.
         var result = Run(Connected(), command);

         Assert.Equal(List(expected), Names(result));
         Assert.Empty(result.ErrorIds);
      }

      [Fact]
      public void SnapshotsKeepTheDevicesTheVMHadWhenTaken()
      {
         var session = Connected();
         // Hard disk 2 is removed from the VM before the snapshot is read.
         Run(session, "Get-HardDisk -VM solo-vm -Name 'Hard disk 2' | Remove-HardDisk -Confirm:$false");

         // The snapshot still lists both disks, named under Base, while the VM itself keeps only
         // Hard disk 1.
         var result = Run(session, Snapshot + "Get-HardDisk -Snapshot $snapshot; Get-ScsiController -Snapshot $snapshot -Name *0");

         Assert.Equal(new[] { "Base/Hard disk 1", "Base/Hard disk 2", "Base/SCSI controller 0" }, Names(result));
         Assert.Equal(new[] { "solo-vm/Hard disk 1" }, Names(Run(session, "Get-HardDisk -VM solo-vm")));
      }

      [Theory]
      [InlineData("Get-ScsiController -Id VirtualMachine-vm-1/1000, VirtualMachine-vm-1/1099", "solo-vm/SCSI controller 0", "Core_VirtualDeviceGetter_EndProcessingErrorHandled")]
      [InlineData("Get-ScsiController -VM solo-vm -Id VirtualMachine-vm-1/9*", "", "")]
      [InlineData("Get-CDDrive -VM solo-vm -Name nosuch", "", "Core_OutputHelper_ReportErrorIfNotFound_ObjectNotFound")]
      [InlineData("Get-ScsiController -Id Other/1000", "", "Core_VirtualDeviceGetter_GetMoListFromCmdletParameter_InsufficientParameters")]
      [InlineData("Get-NetworkAdapter", "", "Core_VirtualDeviceGetter_GetMoListFromCmdletParameter_InsufficientParameters")]
      public void NamesAndIdsThatMatchNothingAndMissingParentsAreReported(string command, string expected, string errors)
      {
         // An unmatched id is reported once, after the matched ones, while an unmatched wildcard
         // id under -VM is silent. An unmatched name is reported. An id whose parent part is not a
         // VM id, or a call with no parent at all, gives InsufficientParameters.
         var result = Run(Connected(), command);

         Assert.Equal(List(expected), Names(result));
         Assert.Equal(List(errors), result.ErrorIds);
      }

      [Theory]
      [InlineData("Get-NetworkAdapter -VM solo-vm | Remove-NetworkAdapter", "Get-NetworkAdapter -VM solo-vm")]
      [InlineData("Get-CDDrive -VM solo-vm | Remove-CDDrive", "Get-CDDrive -VM solo-vm")]
      [InlineData("Get-FloppyDrive -VM solo-vm | Remove-FloppyDrive", "Get-FloppyDrive -VM solo-vm")]
      [InlineData("Get-HardDisk -VM solo-vm -Name 'Hard disk 2' | Remove-HardDisk", "Get-HardDisk -VM solo-vm | ? Name -eq 'Hard disk 2'")]
      [InlineData("Get-NetworkAdapter -VM solo-vm | Set-NetworkAdapter -NetworkName 'Backup Network'", "Get-NetworkAdapter -VM solo-vm | ? NetworkName -eq 'VM Network'")]
      public void ChangesAskFirstAndShowInTheNextRead(string change, string read)
      {
         var session = Connected();

         // Answering N leaves the device, so the read still finds one. Answering Y then applies
         // the change, so the read finds none. Each run prompts once, for two prompts in all.
         Host.Answer = 'N';
         Run(session, change);
         Assert.Single(Run(session, read).Output);

         Host.Answer = 'Y';
         Run(session, change);
         Assert.Empty(Run(session, read).Output);
         Assert.Equal(2, Host.Prompts);
      }

      [Theory]
      [InlineData("", 100)]
      [InlineData("-DeletePermanently", 130)]
      public void RemoveHardDiskDeletesTheDiskFileOnlyWhenAskedTo(string option, double freeGB)
      {
         var session = Connected();

         // The free space of datastore-1 is read through the server's client. It stays at 100 GB
         // when the disk is only detached and rises to 130 GB with -DeletePermanently.
         var result = Run(session, "Get-HardDisk -VM solo-vm -Name 'Hard disk 2' | Remove-HardDisk -Confirm:$false " + option + ";" +
            "([EvteTo.VimAutomation.ViCore.Interop.V1.VIObjectCoreInterop]$global:DefaultVIServer).Client.VimClient" +
            ".GetView([EvteTo.Vim.ManagedObjectReference]::new('Datastore', 'datastore-1'), $null).Summary.FreeSpace / 1GB");

         Assert.Equal(freeGB, System.Convert.ToDouble(result.Output.Single().BaseObject));
         Assert.Equal(new[] { "solo-vm/Hard disk 1" }, Names(Run(session, "Get-HardDisk -VM solo-vm")));
      }

      [Fact]
      public void NewNetworkAdapterAddsAnAdapterOnTheNamedNetwork()
      {
         var session = Connected();

         // The new adapter takes the next free number, 2. Its generated address must start with
         // 00:50:56 and have a fourth octet beginning with 8, 9, a or b, as the pattern below
         // requires.
         var added = Run(session, "New-NetworkAdapter -VM solo-vm -NetworkName 'Backup Network' -StartConnected -Type e1000");

         Assert.Equal(new[] { "solo-vm/Network adapter 2" }, Names(added));
         Assert.Matches("^Network adapter 2 Backup Network e1000 00:50:56:[89ab].:..:.. True True$",
            Names(Run(session, "Get-NetworkAdapter -VM solo-vm -Name 'Network adapter 2' | " + Settings)).Single());
      }

      [Fact]
      public void ANetworkThatIsNotFoundStopsTheCommandForEveryVM()
      {
         var session = Connected();

         // The unknown network fails the command once for both VMs, so each still has only Network
         // adapter 1.
         var result = Run(session, "New-NetworkAdapter -VM solo-vm, app01 -NetworkName nosuch");

         Assert.Equal(new[] { "Core_VirtualDeviceService_NetworkNotFound" }, result.ErrorIds);
         Assert.Equal(new[] { "solo-vm/Network adapter 1", "app01/Network adapter 1" }, Names(Run(session, "Get-NetworkAdapter -VM solo-vm, app01")));
      }

      // New-NetworkAdapter and Set-NetworkAdapter write the adapters as the server holds them now.
      [Theory]
      [InlineData("New-NetworkAdapter -VM solo-vm -Portgroup DPortGroup01", "DPortGroup01", "")]
      [InlineData("New-NetworkAdapter -VM solo-vm -DistributedSwitch DSwitch01 -PortId 3", "DPortGroup01", "")]
      [InlineData("New-NetworkAdapter -VM solo-vm -DistributedSwitch DSwitch01 -PortId 4", "", "Core_VimService_NotFound")]
      [InlineData("Get-NetworkAdapter -VM solo-vm | Set-NetworkAdapter -Portgroup DPortGroup01 -Confirm:$false", "DPortGroup01", "")]
      [InlineData("Get-NetworkAdapter -VM app01 | Set-NetworkAdapter -NetworkName 'VM Network' -Confirm:$false", "VM Network", "")]
      [InlineData("Get-NetworkAdapter -VM solo-vm | Set-NetworkAdapter -DistributedSwitch DSwitch01 -PortId 0 -Confirm:$false", "DPortGroup01", "")]
      public void AdaptersConnectToNetworksPortGroupsAndPortsOfSwitches(string command, string networks, string errors)
      {
         var session = Connected();

         // Written adapters are piped to NetworkName. Port 3 of DSwitch01 gives DPortGroup01, port
         // 4 is not found, and an adapter already on a network can move to a port group or back.
         var result = Run(session, command + " | % NetworkName");

         Assert.Equal(List(errors), result.ErrorIds);
         Assert.Equal(List(networks), Names(result));
      }

      [Fact]
      public void SetNetworkAdapterChangesOnlyTheGivenSettings()
      {
         var session = Connected();

         // Type, MAC address and Connected change, while NetworkName and StartConnected keep their
         // earlier values.
         Run(session, "Get-NetworkAdapter -VM solo-vm | Set-NetworkAdapter -Type e1000e -MacAddress 00:50:56:00:00:99 -Connected $false -Confirm:$false");

         Assert.Equal(new[] { "Network adapter 1 VM Network e1000e 00:50:56:00:00:99 False True" }, Names(Run(session, "Get-NetworkAdapter -VM solo-vm | " + Settings)));
      }

      [Theory]
      [InlineData("00:50:56:3f:ff:ff", "")]
      [InlineData("00:50:56:40:00:00", "ParameterBindingFailed")]
      [InlineData("00:0c:29:00:00:01", "ParameterBindingFailed")]
      public void StaticMacAddressesMustLieInTheAllowedRange(string macAddress, string error)
      {
         var session = Connected();

         // Static addresses are checked at parameter binding. 00:50:56:3f:ff:ff passes, while the
         // next address up and one with another prefix fail.
         var result = Run(session, "New-NetworkAdapter -VM solo-vm -NetworkName 'VM Network' -MacAddress " + macAddress + " | % MacAddress");

         Assert.Equal(List(error), result.ErrorIds);
         // On success the written address equals the one given; on failure nothing is written.
         Assert.Equal(List(error.Length == 0 ? macAddress : ""), Names(result));
      }
   }
}
