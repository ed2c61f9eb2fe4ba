using System.Linq;
using System.Management.Automation.Runspaces;
using EvteTo.VimAutomation.Sdk.Types.V1;
using EvteTo.VimAutomation.ViCore.Impl.V1;
using EvteTo.VimAutomation.ViCore.Interop.V1;
using Xunit;

namespace EvteTo.VimAutomation.Tests
{
   /// <summary>
   /// New-VM in each of its parameter sets, Wait-Task and Get-VMQuestion on the inventory of
   /// test-inventory.xml, and the rules they rest on: New-VM's parameter checks, confirmation, RunAsync
   /// against waiting, the errors that stay non-terminating, the parameters of each pipeline input.
   /// </summary>
   public class NewVMTests : TestSession
   {
      private Runspace Connected()
      {
         var session = NewSession();
         Run(session, Connect);
         return session;
      }

      private static string[] Names(Result result) =>
         result.Output.Select(o => o.BaseObject as string ?? (string)o.Properties["Name"].Value).ToArray();

      // The server's view of the module's object as it is now.
      private static T ViewOf<T>(object obj) where T : Vim.ViewBase
      {
         var mo = (VIObjectCoreInterop)obj;
         return (T)mo.Client.VimClient.GetView(ViewConverter.ToMoRef(mo.Id), null);
      }

      [Fact]
      public void NewVMCreatesAVMThatTheNextLookupFinds()
      {
         var result = Run(Connected(), "New-VM -Name new01 -VMHost solo.lab -MemoryGB 2 -NumCpu 2 -GuestId ubuntu64Guest -Notes 'Web' " +
            "-Version v13 -VMSwapfilePolicy WithVM; Get-VMHost -VM new01");

         Assert.Equal(new[] { "new01", "solo.lab" }, Names(result));
         var config = ViewOf<Vim.VirtualMachine>(result.Output[0].BaseObject).Config;
         Assert.Equal(new object[] { 2048, 2, "ubuntu64Guest", "Web", "vmx-13", "vmDirectory", "[local1] new01/new01.vmx" },
            new object[] { config.Hardware.MemoryMB, config.Hardware.NumCPU, config.GuestId, config.Annotation, config.Version, config.SwapPlacement, config.Files.VmPathName });
      }

      [Fact]
      public void NewVMDeploysATemplateWithACustomizationSpec()
      {
         var result = Run(Connected(), "New-VM -Name lin01 -Template tpl01 -VMHost node01.lab -OSCustomizationSpec linux-spec; Get-DatastoreCluster -VM lin01");

         Assert.Equal(new[] { "lin01", "Pod01" }, Names(result));
         var vm = ViewOf<Vim.VirtualMachine>(result.Output[0].BaseObject);
         Assert.False(vm.Config.Template);
         Assert.Equal("lin01.lab.test", vm.Guest.HostName);
      }

      [Fact]
      public void NewVMClonesAVMAlsoLinkedToASnapshot()
      {
         var result = Run(Connected(), "New-VM -Name copy01 -VM app01 -VMHost node01.lab -Notes 'Copy'; " +
            "New-VM -Name linked01 -VM app01 -VMHost node01.lab -LinkedClone -ReferenceSnapshot base; Get-VMHost -VM copy01, linked01");

         Assert.Equal(new[] { "copy01", "linked01", "node01.lab" }, Names(result));
         Assert.Equal("Copy", ViewOf<Vim.VirtualMachine>(result.Output[0].BaseObject).Config.Annotation);
      }

      [Fact]
      public void NewVMRunAsyncWritesTheTaskThatWaitTaskWaitsFor()
      {
         var session = Connected();

         var task = (Task)Run(session, "New-VM -Name async01 -VMHost solo.lab -RunAsync").Output.Single().BaseObject;
         Assert.Equal(TaskState.Success, task.State);

         Run(session, "$task = New-VM -Name async02 -ResourcePool Production -RunAsync");
         Assert.Equal(new[] { "async02" }, Names(Run(session, "$task | Wait-Task")));
      }

      [Fact]
      public void WaitTaskReportsAFailedTaskAndGoesOn()
      {
         var result = Run(Connected(), "$failed = New-VM -Name solo-vm -VMHost solo.lab -RunAsync; $done = New-VM -Name async01 -VMHost solo.lab -RunAsync; " +
            "Wait-Task $failed, $done");

         Assert.Equal(new[] { "async01" }, Names(result));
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
         var result = Run(Connected(), command + " | % { $_.VM.Name + ' ' + $_.Id }");

         Assert.Equal(expected, Names(result));
      }

      [Theory]
      [InlineData("-VMHost solo.lab -DiskMB 10 -DiskGB 1", "Core_SharedParameterHelper_TryValidateUnits_BothSpecified")]
      [InlineData("-VMHost solo.lab -MemoryMB 512 -MemoryGB 1", "Core_SharedParameterHelper_TryValidateUnits_BothSpecified")]
      [InlineData("-VMHost node02.lab", "Core_SharedParameterHelper_VerifyVmHostState_InvalidState")]
      [InlineData("-VM app01 -VMHost solo.lab -LinkedClone", "ViCore_NewVM_RequiredReferenceSnapshot")]
      [InlineData("-VM app01 -VMHost solo.lab -ReferenceSnapshot base", "ViCore_NewVM_RequiredReferenceSnapshot")]
      [InlineData("-VM app01", "ViCore_NewVM_NoResourcePoolSpecified")]
      [InlineData("-ResourcePool solo.lab -VMHost node01.lab", "ViCore_NewVM_TwoHostsPassedAsArguments")]
      [InlineData("-VMHost solo.lab -NetworkName Lan -Portgroup DPortGroup01", "ViCore_NewVM_BothNetworkAndPortgroupSpecified")]
      [InlineData("-VMHost solo.lab -AdvancedOption ([EvteTo.VimAutomation.ViCore.Types.V1.SdrsVMDiskAntiAffinityRule]::new([string[]]'Hard disk 1'))",
         "Core_NewVm_TryValidateParameterList_OnProcessRecord_InvalidSdrsArguments")]
      public void NewVMChecksItsParametersBeforeItStarts(string parameters, string errorId)
      {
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
         var result = Run(Connected(), "try { " + command + " | % Name; 'went on' } catch { 'stopped'; Write-Error -ErrorRecord $_ }");

         Assert.Equal(outcome, string.Join(" ", Names(result)));
         Assert.Equal(new[] { errorId }, result.ErrorIds);
      }

      [Fact]
      public void NewVMAsksForConfirmation()
      {
         var session = Connected();

         Host.Answer = 'N';
         Assert.Empty(Run(session, "New-VM -Name asked01 -VMHost solo.lab -Confirm; Get-VMHost -VM asked01").Output);
         Host.Answer = 'Y';
         Assert.Equal(new[] { "asked01" }, Names(Run(session, "New-VM -Name asked01 -VMHost solo.lab -Confirm")));
         Assert.Equal(2, Host.Prompts);
      }

      [Fact]
      public void NewVMGivesTheVMItsSettingsInTheCluster()
      {
         var result = Run(Connected(), "New-VM -Name ha01 -ResourcePool Web -HARestartPriority High -HAIsolationResponse PowerOff " +
            "-DrsAutomationLevel PartiallyAutomated; Get-Cluster Cluster01");

         var vm = (VIObjectCore)result.Output[0].BaseObject;
         var config = ViewOf<Vim.ClusterComputeResource>(result.Output[1].BaseObject).ConfigurationEx;
         var ha = config.DasVmConfig.Single();
         var drs = config.DrsVmConfig.Single();
         Assert.Equal(new object[] { vm.Id, "high", "powerOff" }, new object[] { ha.Key.ToString(), ha.DasSettings.RestartPriority, ha.DasSettings.IsolationResponse });
         Assert.Equal(new object[] { vm.Id, true, "partiallyAutomated" }, new object[] { drs.Key.ToString(), drs.Enabled, drs.Behavior });
      }
   }
}
