/*
 * Checks how content library items are found and used: by name with wildcards and an item type, by
 * Id, and as the source of New-VM. Each test connects a new session. Written objects are compared
 * as sorted text, so the order in which libraries or servers return items does not matter.
 */
using System.Linq;
using Xunit;

namespace EvteTo.VimAutomation.Tests
{
   /// <summary>
   /// Get-ContentLibraryItem on the content libraries of test-inventory.xml: "Images" on 127.0.0.1,
   /// "Remote" on localhost.
   /// </summary>
   public class ContentLibraryTests : TestSession
   {
      /// <summary>
      /// Sorts the text of each object, because items gathered from several libraries or servers
      /// can come in any order.
      /// </summary>
      private static string[] Lines(Result result) => result.Output.Select(o => o.BaseObject.ToString()).OrderBy(n => n).ToArray();

      [Fact]
      public void GetContentLibraryItemGetsTheItemsByNameAndTypeWithTheirLibrary()
      {
         var session = NewSession();
         Run(session, Connect);

         // The expected lines show the types in lower case, so -ItemType OVF has to match ovf.
         var result = Run(session, "Get-ContentLibraryItem debian* -ItemType OVF, iso | % { $_.Name + ' ' + $_.ItemType + ' ' + $_.ContentLibrary }");

         Assert.Equal(new[] { "debian-tpl ovf Images", "debian.iso iso Images" }, Lines(result));
      }

      [Fact]
      public void NewVMDeploysTheTemplateOfAnItemAndRefusesAnItemWithout()
      {
         var session = NewSession();
         Run(session, Connect);

         // Deploying debian-tpl gives a VM with a disk on shared1. debian.iso carries no template,
         // so the second New-VM writes only an error and no VM.
         var result = Run(session, "New-VM -Name deb01 -ContentLibraryItem debian-tpl -VMHost node01.lab | % Name; Get-HardDisk -VM deb01 | % Filename; " +
            "New-VM -Name deb02 -ContentLibraryItem debian.iso -VMHost node01.lab");

         Assert.Equal(new[] { "deb01", "[shared1] deb01/deb01.vmdk" }, result.Output.Select(o => o.ToString()));
         Assert.Equal(new[] { "Core_VmService_DeployContentLibraryTemplate_NoTemplate" }, result.ErrorIds);
      }

      /// <summary>
      /// Each row mixes found and missing names or Ids across both servers. A name or Id missing
      /// from every server gives exactly one ObjectNotFound error, quoting it, rather than one
      /// error per server. A VirtualMachine Id is not a content library item, so it counts as
      /// missing.
      /// </summary>
      [Theory]
      [InlineData("Get-ContentLibraryItem -Id ContentLibraryItem-item-2, ContentLibraryItem-item-9", new[] { "debian-vm" }, "ContentLibraryItem-item-9")]
      [InlineData("Get-ContentLibraryItem -Id VirtualMachine-vm-3, ContentLibraryItem-item-4", new[] { "debian-tpl" }, "VirtualMachine-vm-3")]
      [InlineData("Get-ContentLibraryItem debian-tpl, nosuch -Server localhost", new[] { "debian-tpl" }, "nosuch")]
      public void NamesAndIdsThatMatchNoItemOnAnyServerAreReportedOnce(string command, string[] expected, string missing)
      {
         var session = NewSession();
         Run(session, Connect + ";" + ConnectLocalhost);

         var result = Run(session, command);

         Assert.Equal(expected, Lines(result));
         Assert.Equal(new[] { "Core_OutputHelper_ReportErrorIfNotFound_ObjectNotFound" }, result.ErrorIds);
         Assert.Contains("'" + missing + "'", result.Streams.Error[0].ToString());
      }
   }
}
