/*
 * Builds VMs with New-VM through script text, then reads back what was made with Get-View,
 * Get-HardDisk, Get-NetworkAdapter and the drive getters. The reads run in the same script or
 * session, so they see the new objects. Sessions come from Connected, or from Connect and
 * ConnectLocalhost together where the second server's datastore cluster is needed. Lines reduces
 * output to strings or Name values in output order. The confirmation test sets Host.Answer before
 * each run and counts Host.Prompts at the end. A RunAsync test casts the output to the Sdk Task
 * type to read its state.
 */
using System.Linq;
using System.Management.Automation.Runspaces;
using EvteTo.VimAutomation.Sdk.Types.V1;
using Xunit;

namespace EvteTo.VimAutomation.Tests
{
   /// <summary>
   /// New-VM in each of its parameter sets, Wait-Task and Get-VMQuestion on the inventory of
   /// test-inventory.xml, and the rules they rest on: New-VM's parameter checks, confirmation, RunAsync
   /// against waiting, the errors that stay non-terminating, the parameters of each pipeline input.
   /// What the server made is read back through Get-View and the device getters.
   /// </summary>
   public class NewVMTests : TestSession
   {
      /// <summary>
      /// New session with Connect already run; the result of that run is ignored.
      /// </summary>
      private Runspace Connected()
      {
         var session = NewSession();
         Run(session, Connect);
         return session;
      }

      /// <summary>
      /// Strings stay as they are and other objects give their Name. Unlike a sorted list, output
      /// order is part of what is asserted.
      /// </summary>
      private static string[] Lines(Result result) =>
         result.Output.Select(o => o.BaseObject as string ?? (string)o.Properties["Name"].Value).ToArray();

      [Fact]
      public void NewVMCreatesAVMThatTheNextLookupFinds()
      {
         // The two disks of 2 and 1 GB become new01.vmdk and new01_1.vmdk on local1. MemoryGB 2
         // reads back as 2048 MB, v13 as vmx-13 and WithVM as vmDirectory. Thin marks both
         // backings as thin, which gives "True True". -CD and -Floppy each add one drive.
         var result = Run(Connected(), "New-VM -Name new01 -VMHost solo.lab -DiskGB 2, 1 -DiskStorageFormat Thin -MemoryGB 2 -NumCpu 2 " +
            "-GuestId ubuntu64Guest -CD -Floppy -NetworkName 'VM Network' -Notes Web -Version v13 -VMSwapfilePolicy WithVM | % Name; " +
            "Get-VMHost -VM new01 | % Name; Get-HardDisk -VM new01 | % Filename; Get-NetworkAdapter -VM new01 | % NetworkName; " +
            "@(Get-CDDrive -VM new01).Count; @(Get-FloppyDrive -VM new01).Count; " +
            "$c = (Get-View -VIObject new01).Config; $c.Hardware.MemoryMB, $c.Hardware.NumCPU, $c.GuestId, $c.Annotation, $c.Version, $c.SwapPlacement -join ' '; " +
            "$c.Hardware.Device.Backing.ThinProvisioned -join ' '");

         Assert.Equal(new[] { "new01", "solo.lab", "[local1] new01/new01.vmdk", "[local1] new01/new01_1.vmdk", "VM Network", "1", "1",
            "2048 2 ubuntu64Guest Web vmx-13 vmDirectory", "True True" }, result.Output.Select(o => o.ToString()));
      }

      [Theory]
      [InlineData("-VMHost solo.lab -DiskPath '[local1] spare/spare.vmdk'", "Get-HardDisk -VM x | % { $_.Filename + ' ' + $_.CapacityGB }", "[local1] spare/spare.vmdk 4")]
      [InlineData("-ResourcePool Cluster01 -Portgroup DPortGroup01", "Get-NetworkAdapter -VM x | % NetworkName", "DPortGroup01")]
      [InlineData("-VMHost solo.lab -Portgroup 'VM Network'", "Get-NetworkAdapter -VM x | % NetworkName", "VM Network")]
      public void NewVMAttachesExistingDisksAndPortGroups(string parameters, string query, string expected)
      {
         // Out-Null drops New-VM's own output, so the only output is the query's. Single also
         // fails if the query returns zero lines or several. The existing disk keeps its path and
         // reports 4 GB.
         var result = Run(Connected(), "New-VM -Name x " + parameters + " | Out-Null; " + query);

         Assert.Equal(expected, result.Output.Single().ToString());
      }

      [Fact]
      public void NewVMDeploysATemplateWithACustomizationSpec()
      {
         // The VM deployed from tpl01 lands on shared1 in Pod01 and is not a template. Its guest
         // host name reads lin01.lab.test.
         var result = Run(Connected(), "New-VM -Name lin01 -Template tpl01 -VMHost node01.lab -OSCustomizationSpec linux-spec | % Name; " +
            "Get-DatastoreCluster -VM lin01 | % Name; $v = Get-View -VIObject lin01; $v.Config.Template, $v.Guest.HostName -join ' '; " +
            "Get-HardDisk -VM lin01 | % Filename");

         Assert.Equal(new[] { "lin01", "Pod01", "False lin01.lab.test", "[shared1] lin01/lin01.vmdk" }, result.Output.Select(o => o.ToString()));
      }

      [Fact]
      public void NewVMClonesAVMAlsoLinkedToASnapshot()
      {
         // The full clone keeps the Notes and gets thin backing. The linked clone from snapshot
         // Base gets one disk per source disk, and each disk's Parent is the matching file of
         // solo-vm; "? Parent" keeps only backings that have a parent.
         var result = Run(Connected(), "New-VM -Name copy01 -VM app01 -VMHost node01.lab -DiskStorageFormat Thin -Notes Copy | % Name; " +
            "New-VM -Name linked01 -VM solo-vm -VMHost solo.lab -LinkedClone -ReferenceSnapshot Base | % Name; " +
            "(Get-View -VIObject copy01).Config | % { $_.Annotation + ' ' + $_.Hardware.Device.Backing.ThinProvisioned }; Get-HardDisk -VM copy01 | % Filename; " +
            "(Get-View -VIObject linked01).Config.Hardware.Device.Backing | ? Parent | % { $_.FileName + ' < ' + $_.Parent.FileName }");

         Assert.Equal(new[] { "copy01", "linked01", "Copy True", "[shared1] copy01/copy01.vmdk",
            "[local1] linked01/linked01.vmdk < [local1] solo-vm/solo-vm.vmdk", "[local1] linked01/linked01_1.vmdk < [local1] solo-vm/solo-vm_1.vmdk" },
            result.Output.Select(o => o.ToString()));
      }

      [Fact]
      public void AClonesAdaptersGetNewAddressesButManualOnes()
      {
         // c1 is cloned before the source's MAC is set by hand, and c2 after. The pattern requires
         // c1's address to be a 00:50:56 one whose fourth byte begins with 8, 9, a or b, and c2 to
         // keep the manual 00:50:56:00:00:09.
         var result = Run(Connected(), "New-VM -Name c1 -VM solo-vm -VMHost solo.lab | Out-Null; " +
            "Get-NetworkAdapter -VM solo-vm | Set-NetworkAdapter -MacAddress 00:50:56:00:00:09 -Confirm:$false | Out-Null; " +
            "New-VM -Name c2 -VM solo-vm -VMHost solo.lab | Out-Null; Get-NetworkAdapter -VM c1, c2 | % MacAddress");

         Assert.Matches("^00:50:56:[89ab].:..:.. 00:50:56:00:00:09$", string.Join(" ", Lines(result)));
      }

      [Fact]
      public void NewVMRegistersAVMFileOnADatastoreOnce()
      {
         var session = Connected();

         // With no -Name, the registered VM takes lost01 from the file, along with its disk and
         // the given Notes.
         var result = Run(session, "New-VM -VMFilePath '[local1] lost01/lost01.vmx' -VMHost solo.lab -Notes Back | % Name; " +
            "Get-HardDisk -VM lost01 | % Filename; (Get-View -VIObject lost01).Config.Annotation");
         Assert.Equal(new[] { "lost01", "[local1] lost01/lost01.vmdk", "Back" }, result.Output.Select(o => o.ToString()));

         // A second registration of the same .vmx fails with AlreadyExists and no output, even
         // under another name.
         result = Run(session, "New-VM -VMFilePath '[local1] lost01/lost01.vmx' -Name lost02 -VMHost solo.lab");
         Assert.Empty(result.Output);
         Assert.Equal(new[] { "Core_VimService_AlreadyExists" }, result.ErrorIds);
      }

      [Fact]
      public void NewVMKeepsVMsAndDisksApartOnADatastoreCluster()
      {
         var session = NewSession();
         // LocalPod is found only through the localhost connection. a1 goes to fast1. The
         // anti-affinity rule naming a1 puts a2 on fast2. The disk rule over hard disks 1 and 2
         // splits a3's first two disks across fast1 and fast2, while disk 3, outside the rule,
         // goes to fast1. The pod config then holds the rule "a2 anti-affinity 1" and the disk ids
         // "2000 2001".
         Run(session, Connect + ";" + ConnectLocalhost);

         var result = Run(session, "$a = New-VM -Name a1 -ResourcePool other.lab -Datastore LocalPod; " +
            "$apart = [EvteTo.VimAutomation.ViCore.Types.V1.SdrsVMAntiAffinityRule]::new([EvteTo.VimAutomation.ViCore.Types.V1.Inventory.VirtualMachine[]]$a); " +
            "$disks = [EvteTo.VimAutomation.ViCore.Types.V1.SdrsVMDiskAntiAffinityRule]::new([string[]]('Hard disk 1', 'Hard disk 2')); " +
            "New-VM -Name a2 -ResourcePool other.lab -Datastore LocalPod -AdvancedOption $apart | Out-Null; " +
            "New-VM -Name a3 -ResourcePool other.lab -Datastore LocalPod -DiskGB 1, 1, 1 -AdvancedOption $disks | Out-Null; " +
            "(Get-View -VIObject a1).Config.Files.VmPathName; (Get-View -VIObject a2).Config.Files.VmPathName; Get-HardDisk -VM a3 | % Filename; " +
            "(Get-View -VIObject LocalPod).PodStorageDrsEntry.StorageDrsConfig | % { $_.Rule.Name; $_.VmConfig.IntraVmAntiAffinity.DiskId -join ' ' }");

         Assert.Equal(new[] { "[fast1] a1/a1.vmx", "[fast2] a2/a2.vmx", "[fast1] a3/a3.vmdk", "[fast2] a3/a3.vmdk", "[fast1] a3/a3_1.vmdk",
            "a2 anti-affinity 1", "2000 2001" }, result.Output.Select(o => o.ToString()));
      }

      [Fact]
      public void NewVMRunAsyncWritesTheTaskThatWaitTaskWaitsFor()
      {
         var session = Connected();

         // With -RunAsync the output is a Task and not a VM; its state reads Success by the time
         // Run returns.
         var task = (Task)Run(session, "New-VM -Name async01 -VMHost solo.lab -RunAsync").Output.Single().BaseObject;
         Assert.Equal(TaskState.Success, task.State);

         // Wait-Task on the stored task writes the VM that the task made, async02.
         Run(session, "$task = New-VM -Name async02 -ResourcePool Production -HARestartPriority High -RunAsync");
         Assert.Equal(new[] { "async02" }, Lines(Run(session, "$task | Wait-Task")));
      }

      [Fact]
      public void WaitTaskReportsAFailedTaskAndGoesOn()
      {
         // solo-vm already exists, so the first task fails. Wait-Task reports it as one
         // DuplicateName error and still writes async01 from the second task.
         var result = Run(Connected(), "$failed = New-VM -Name solo-vm -VMHost solo.lab -RunAsync; $done = New-VM -Name async01 -VMHost solo.lab -RunAsync; " +
            "Wait-Task $failed, $done");

         Assert.Equal(new[] { "async01" }, Lines(result));
         Assert.Equal(new[] { "Core_VimService_DuplicateName" }, result.ErrorIds);
      }

      [Theory]
      [InlineData("Get-VMQuestion", new[] { "solo-vm vm-1-question-1", "app01 vm-2-question-1" })]
      [InlineData("Get-VMQuestion -VM app01", new[] { "app01 vm-2-question-1" })]
      [InlineData("Get-VMQuestion -QuestionText Retry", new[] { "app01 vm-2-question-1" })]
      [InlineData("Get-VMQuestion -Text retry", new string[0])]
      [InlineData("Get-VMQuestion -QuestionId 1-question", new[] { "solo-vm vm-1-question-1" })]
      public void GetVMQuestionListsThePendingQuestionsByTextAndId(string command, string[] expected)
      {
         // Each question shows its VM's name and its id. -QuestionText Retry matches, -Text retry
         // matches nothing, and '1-question' matches only solo-vm's id.
         Assert.Equal(expected, Lines(Run(Connected(), command + " | % { $_.VM.Name + ' ' + $_.Id }")));
      }

      [Theory]
      [InlineData("-VMHost solo.lab -DiskMB 10 -DiskGB 1", "Core_SharedParameterHelper_TryValidateUnits_BothSpecified")]
      [InlineData("-VMHost solo.lab -MemoryMB 512 -MemoryGB 1", "Core_SharedParameterHelper_TryValidateUnits_BothSpecified")]
      [InlineData("-VMHost node02.lab", "Core_SharedParameterHelper_VerifyVmHostState_InvalidState")]
      [InlineData("-VM app01 -VMHost solo.lab -LinkedClone", "ViCore_NewVM_RequiredReferenceSnapshot")]
      [InlineData("-VM app01 -VMHost solo.lab -ReferenceSnapshot Base", "ViCore_NewVM_RequiredReferenceSnapshot")]
      [InlineData("-VM app01", "ViCore_NewVM_NoResourcePoolSpecified")]
      [InlineData("-ResourcePool solo.lab -VMHost node01.lab", "ViCore_NewVM_TwoHostsPassedAsArguments")]
      [InlineData("-VMHost solo.lab -NetworkName Lan -Portgroup DPortGroup01", "ViCore_NewVM_BothNetworkAndPortgroupSpecified")]
      [InlineData("-VMHost solo.lab -AdvancedOption ([EvteTo.VimAutomation.ViCore.Types.V1.SdrsVMDiskAntiAffinityRule]::new([string[]]'Hard disk 1'))",
         "Core_NewVm_TryValidateParameterList_OnProcessRecord_InvalidSdrsArguments")]
      [InlineData("-VM app01 -VMHost node01.lab -Datastore Pod01 -AdvancedOption ([EvteTo.VimAutomation.ViCore.Types.V1.SdrsVMDiskAntiAffinityRule]::new([string[]]'Hard disk 9'))",
         "ViCore_NewVM_TryValidateParameterList_OnProcessRecord_InvalidDiskId")]
      [InlineData("-Template tpl01 -VMHost node01.lab -Datastore Pod01 -AdvancedOption ([EvteTo.VimAutomation.ViCore.Types.V1.SdrsVMDiskAntiAffinityRule]::new([string[]]'Hard disk 9'))",
         "ViCore_NewVM_TryValidateParameterList_OnProcessRecord_InvalidDiskId")]
      public void NewVMChecksItsParametersBeforeItStarts(string parameters, string errorId)
      {
         // Appending Get-VMHost -VM x shows that no VM named x was made. Only the first error id,
         // the one from New-VM's checks, is compared.
         var result = Run(Connected(), "New-VM -Name x " + parameters + "; Get-VMHost -VM x");

         Assert.Empty(result.Output);
         Assert.Equal(errorId, result.ErrorIds.First());
      }

      [Theory]
      [InlineData("New-VM -Name x -ResourcePool Cluster01 -VMHost solo.lab", "ViCore_VmServiceImpl_HostNotInCluster", "went on")]
      [InlineData("New-VM -Name x -VMHost solo.lab -HARestartPriority High", "ViCore_VmServiceImpl_ClusterSettingsNeedCluster", "went on")]
      [InlineData("New-VM -Name x -Template tpl01 -VMHost node01.lab -OSCustomizationSpec win-spec", "ViCore_VmServiceImpl_TryValidateCustomization", "went on")]
      [InlineData("New-VM -VM solo-vm, app01 -VMHost node01.lab -Datastore shared1 -Location Apps", "Core_VimService_DuplicateName", "solo-vm went on")]
      [InlineData("Get-VMHost solo.lab, node01.lab | New-VM -Name x", "Core_VimService_DuplicateName", "x went on")]
      [InlineData("New-VM -Name x -VMHost solo.lab -Datastore shared1", "Core_VimService_InvalidDatastore", "stopped")]
      public void NewVMKeepsTheErrorsOfOneVMNonTerminating(string command, string errorId, string outcome)
      {
         // 'went on' is written only if New-VM returned, and 'stopped' only if it threw.
         // Write-Error puts the caught record back, so ErrorIds still holds it. With two sources
         // or two piped hosts, one VM is made and its name is written, the duplicate fails, and
         // the script continues. InvalidDatastore alone stops it.
         var result = Run(Connected(), "try { " + command + " | % Name; 'went on' } catch { 'stopped'; Write-Error -ErrorRecord $_ }");

         Assert.Equal(outcome, string.Join(" ", Lines(result)));
         Assert.Equal(new[] { errorId }, result.ErrorIds);
      }

      [Fact]
      public void NewVMAsksForConfirmation()
      {
         var session = Connected();

         // 'N' declines the prompt, so asked01 is not made and the lookup finds nothing.
         Host.Answer = 'N';
         Assert.Empty(Run(session, "New-VM -Name asked01 -VMHost solo.lab -Confirm; Get-VMHost -VM asked01").Output);
         // 'Y' accepts the prompt and the VM comes out. One prompt per run makes two in total.
         Host.Answer = 'Y';
         Assert.Equal(new[] { "asked01" }, Lines(Run(session, "New-VM -Name asked01 -VMHost solo.lab -Confirm")));
         Assert.Equal(2, Host.Prompts);
      }

      [Fact]
      public void NewVMGivesTheVMItsSettingsInTheCluster()
      {
         // The VM's HA and DRS entries in Cluster01's ConfigurationEx are matched to it by Key
         // against $vm.Id; the first of each group of three lines is that match. The given values
         // read back as high, powerOff and partiallyAutomated, and DRS reads as Enabled.
         var result = Run(Connected(), "$vm = New-VM -Name ha01 -ResourcePool Web -HARestartPriority High -HAIsolationResponse PowerOff " +
            "-DrsAutomationLevel PartiallyAutomated; $c = (Get-View -VIObject Cluster01).ConfigurationEx; " +
            "$c.DasVmConfig | % { $_.Key.ToString() -eq $vm.Id; $_.DasSettings.RestartPriority; $_.DasSettings.IsolationResponse }; " +
            "$c.DrsVmConfig | % { $_.Key.ToString() -eq $vm.Id; $_.Enabled; $_.Behavior }");

         Assert.Equal(new[] { "True", "high", "powerOff", "True", "True", "partiallyAutomated" }, result.Output.Select(o => o.ToString()));
      }
   }
}
