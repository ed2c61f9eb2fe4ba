using System.Linq;
using System.Management.Automation.Runspaces;
using EvteTo.VimAutomation.ViCore.Types.V1;
using EvteTo.VimAutomation.ViCore.Types.V1.Tagging;
using Xunit;

namespace EvteTo.VimAutomation.Tests
{
   /// <summary>
   /// Tag categories, tags and tag assignments on the tagging store of 127.0.0.1 (a management server;
   /// localhost is a host's own endpoint, which offers no tagging), and the rules they rest on:
   /// cardinality, the entity types of a category, ids that match nothing, confirmation, the servers
   /// that offer tagging, and the Tag filters of the inventory cmdlets.
   /// </summary>
   public class TaggingTests : TestSession
   {
      // Owner: one tag per object, on VMs and hosts; Env: any number, on every kind.
      private const string Tags =
         "New-TagCategory Owner -Cardinality Single -EntityType VirtualMachine, VMHost | Out-Null; " +
         "New-TagCategory Env -Cardinality Multiple | Out-Null; " +
         "'Alice', 'Bob' | % { New-Tag $_ -Category Owner } | Out-Null; " +
         "'Prod', 'Test' | % { New-Tag $_ -Category Env } | Out-Null; ";

      /// <summary>
      /// Gives a fresh session with Tags applied; Connect must come first, since the tagging
      /// cmdlets need a connected server that offers tagging.
      /// </summary>
      private Runspace Tagged()
      {
         var session = NewSession();
         Run(session, Connect);
         Run(session, Tags);
         return session;
      }

      /// <summary>
      /// String outputs are taken as they are, and objects contribute their Name property. OrderBy
      /// uses the culture-aware default comparer, so "Test app01" sorts before "Test Apps", unlike
      /// ordinal order where the capital letter comes first.
      /// </summary>
      private static string[] Lines(Result result) =>
         result.Output.Select(o => o.BaseObject as string ?? (string)o.Properties["Name"].Value).OrderBy(n => n).ToArray();

      /// <summary>
      /// Builds "tag entity" lines for every assignment; callers sort them through Lines.
      /// </summary>
      private const string Assignments = "Get-TagAssignment | % { $_.Tag.Name + ' ' + $_.Entity.Name }";

      [Fact]
      public void NewTagCategoryMakesACategoryOfTheCardinalityAndEntityTypes()
      {
         var session = NewSession();
         Run(session, Connect);

         // Single() also asserts that exactly one object was emitted.
         var category = (TagCategory)Run(session, "New-TagCategory Owner -Description 'Who owns it' -Cardinality Multiple -EntityType VMHost, Cluster").Output.Single().BaseObject;

         Assert.Equal(new object[] { "Owner", "Who owns it", Cardinality.Multiple }, new object[] { category.Name, category.Description, category.Cardinality });
         Assert.Equal(new[] { "VMHost", "Cluster" }, category.EntityType);
         // A category made without -EntityType reports the single entity type "All".
         Assert.Equal(new[] { "All" }, ((TagCategory)Run(session, "New-TagCategory Any").Output.Single().BaseObject).EntityType);
      }

      [Theory]
      [InlineData("Get-TagCategory", new[] { "Env", "Owner" })]
      [InlineData("Get-TagCategory O*", new[] { "Owner" })]
      [InlineData("Get-TagCategory -Id (Get-TagCategory Env).Id", new[] { "Env" })]
      [InlineData("Get-Tag", new[] { "Alice", "Bob", "Prod", "Test" })]
      [InlineData("Get-Tag -Category Owner", new[] { "Alice", "Bob" })]
      [InlineData("Get-TagCategory Env | Get-Tag T*", new[] { "Test" })]
      [InlineData("Get-Tag -Id (Get-Tag Bob).Id", new[] { "Bob" })]
      public void GetTagCategoryAndGetTagFindByNameCategoryOrId(string command, string[] expected)
      {
         // Each case gets its own Tagged session, so no case sees changes made by another.
         Assert.Equal(expected, Lines(Run(Tagged(), command)));
      }

      [Theory]
      [InlineData("Get-TagCategory -Id (Get-TagCategory Env).Id, nosuch", new[] { "Env" }, "nosuch")]
      [InlineData("Get-Tag -Id (Get-Tag Bob).Id, urn:none", new[] { "Bob" }, "urn:none")]
      [InlineData("Get-Tag Nobody", new string[0], "Nobody")]
      public void NamesAndIdsThatMatchNothingAreReportedOnce(string command, string[] expected, string missing)
      {
         // The listed value that matches nothing yields one not-found error, while the matches are
         // still returned.
         var result = Run(Tagged(), command);

         Assert.Equal(expected, Lines(result));
         Assert.Equal(new[] { "Core_OutputHelper_ReportErrorIfNotFound_ObjectNotFound" }, result.ErrorIds);
         // The first error's message must quote the missing value, such as 'nosuch'.
         Assert.Contains("'" + missing + "'", result.Streams.Error[0].ToString());
      }

      [Fact]
      public void SetTagCategoryRenamesDescribesAndChangesCardinalityAndEntityTypes()
      {
         var session = Tagged();

         // -Description '' empties the description, and -AddEntityType appends to the existing
         // types rather than replacing them.
         var category = (TagCategory)Run(session, "Set-TagCategory Owner -Name Owners -Description '' -Cardinality Multiple -AddEntityType Datastore").Output.Single().BaseObject;

         Assert.Equal(new object[] { "Owners", "", Cardinality.Multiple }, new object[] { category.Name, category.Description, category.Cardinality });
         Assert.Equal(new[] { "VirtualMachine", "VMHost", "Datastore" }, category.EntityType);
         // The listing shows only the new name; no category named Owner is left.
         Assert.Equal(new[] { "Env", "Owners" }, Lines(Run(session, "Get-TagCategory")));
      }

      [Fact]
      public void RemoveTagCategoryRemovesItWithItsTags()
      {
         var session = Tagged();

         // Removing Env also removes its two tags, while Owner and its tags stay.
         Run(session, "Remove-TagCategory Env -Confirm:$false");

         Assert.Equal(new[] { "Owner" }, Lines(Run(session, "Get-TagCategory")));
         Assert.Equal(new[] { "Alice", "Bob" }, Lines(Run(session, "Get-Tag")));
      }

      [Fact]
      public void NewTagMakesATagInTheCategoryByNameOrFromThePipeline()
      {
         var session = Tagged();

         var tag = (Tag)Run(session, "New-Tag Carol -Category Owner -Description 'Team C'").Output.Single().BaseObject;
         // The category arrives from the pipeline instead of -Category.
         Run(session, "Get-TagCategory Env | New-Tag Stage");

         Assert.Equal(new object[] { "Carol", "Team C", "Owner" }, new object[] { tag.Name, tag.Description, tag.Category.Name });
         Assert.Equal(new[] { "Prod", "Stage", "Test" }, Lines(Run(session, "Get-Tag -Category Env")));
      }

      [Fact]
      public void SetTagChangesNameOrDescriptionAndNeedsOneOfThem()
      {
         var session = Tagged();

         var tag = (Tag)Run(session, "Set-Tag Alice -Name Alicia -Description new").Output.Single().BaseObject;

         Assert.Equal(new[] { "Alicia", "new" }, new[] { tag.Name, tag.Description });
         // After the rename the tag is called Alicia; with neither -Name nor -Description,
         // parameter validation refuses the call.
         Assert.Equal(new[] { "ViCore_SetTag_TryValidateParameterList_OnBeginProcessing_MissingArgument" }, Run(session, "Set-Tag Alicia").ErrorIds);
      }

      [Fact]
      public void RemoveTagRemovesItWithItsAssignments()
      {
         var session = Tagged();
         // Env allows several tags per object, so both assignments succeed.
         Run(session, "New-TagAssignment Prod solo-vm; New-TagAssignment Test solo-vm");

         Run(session, "Remove-Tag Prod -Confirm:$false");

         Assert.Equal(new[] { "Alice", "Bob", "Test" }, Lines(Run(session, "Get-Tag")));
         Assert.Equal(new[] { "Test solo-vm" }, Lines(Run(session, Assignments)));
      }

      [Fact]
      public void NewTagAssignmentPutsATagOnObjectsOfEveryKind()
      {
         var session = Tagged();

         // Only the first New-TagAssignment keeps its output, so result.Output holds one
         // assignment. The other objects are given as pipeline objects or by name, and names
         // resolve to datacenters, clusters, datastore clusters, VMs, folders, datastores,
         // switches and port groups alike.
         var result = Run(session, "Get-VMHost solo.lab | New-TagAssignment -Tag Alice; " +
            "@(Get-Datacenter Lab, Paris; Get-Cluster Cluster01; Get-DatastoreCluster Pod01) | New-TagAssignment Prod | Out-Null; " +
            "'app01', 'Apps', 'local1', 'Production', 'DSwitch01', 'DPortGroup01' | New-TagAssignment Test | Out-Null");

         // Concatenating Entity directly relies on its string form being the entity's name,
         // "solo.lab" here.
         Assert.Equal(new[] { "Alice solo.lab" }, result.Output.Select(o => ((TagAssignment)o.BaseObject).Tag.Name + " " + ((TagAssignment)o.BaseObject).Entity).ToArray());
         Assert.Empty(result.ErrorIds);
         // All eleven objects carry their tag; Env allows every entity type, so each kind accepts
         // it.
         Assert.Equal(new[] { "Alice solo.lab", "Prod Cluster01", "Prod Lab", "Prod Paris", "Prod Pod01", "Test app01", "Test Apps", "Test DPortGroup01",
            "Test DSwitch01", "Test local1", "Test Production" }, Lines(Run(session, Assignments)));
      }

      [Fact]
      public void AHostsPortGroupIsTaggedAsItsHostsNetworkOfThatName()
      {
         var session = Tagged();
         // The port group is reached through the security policy of the host's 'VM Network' and
         // then tagged.
         Run(session, "$pg = (Get-SecurityPolicy -VirtualPortGroup 'VM Network').VirtualPortGroup; New-TagAssignment Prod $pg");

         // Queried by the port group, the assignment's entity shows the network name.
         Assert.Equal(new[] { "Prod VM Network" }, Lines(Run(session, "Get-TagAssignment -Entity $pg | % { $_.Tag.Name + ' ' + $_.Entity.Name }")));
         // The same assignment is found by category.
         Assert.Equal(new[] { "Prod VM Network" }, Lines(Run(session, "Get-TagAssignment -Category Env | % { $_.Tag.Name + ' ' + $_.Entity.Name }")));
         Run(session, "Get-TagAssignment -Entity $pg | Remove-TagAssignment -Confirm:$false");
         // Removing through the port group leaves none for it.
         Assert.Empty(Run(session, "Get-TagAssignment -Entity $pg").Output);
      }

      [Theory]
      [InlineData("Get-TagAssignment -Entity solo-vm, solo.lab", new[] { "Alice solo-vm", "Bob solo.lab", "Prod solo-vm" })]
      [InlineData("Get-TagAssignment -Category Env", new[] { "Prod Paris", "Prod solo-vm" })]
      [InlineData("Get-TagAssignment solo-vm -Category Owner", new[] { "Alice solo-vm" })]
      public void GetTagAssignmentGetsThemByEntityAndByCategory(string command, string[] expected)
      {
         var session = Tagged();
         // Owner tags go on a VM and on a host, and Prod goes on the same VM and on Paris.
         Run(session, "New-TagAssignment Alice solo-vm; New-TagAssignment Bob solo.lab; New-TagAssignment Prod solo-vm; New-TagAssignment Prod Paris");

         Assert.Equal(expected, Lines(Run(session, command + " | % { $_.Tag.Name + ' ' + $_.Entity.Name }")));
      }

      [Fact]
      public void RemoveTagAssignmentAsksAndRemovesWhatIsConfirmed()
      {
         var session = Tagged();
         Run(session, "New-TagAssignment Prod solo-vm; New-TagAssignment Prod Paris");

         // Declining keeps both assignments in place.
         Host.Answer = 'N';
         Run(session, "Get-TagAssignment -Entity Paris | Remove-TagAssignment");
         Assert.Equal(new[] { "Prod Paris", "Prod solo-vm" }, Lines(Run(session, Assignments)));

         Host.Answer = 'Y';
         Run(session, "Get-TagAssignment -Entity Paris | Remove-TagAssignment");
         Assert.Equal(new[] { "Prod solo-vm" }, Lines(Run(session, Assignments)));
         // Both removals prompted once each.
         Assert.Equal(2, Host.Prompts);
      }

      [Fact]
      public void ACategoryOfCardinalitySingleAllowsOneOfItsTagsOnAnObject()
      {
         var session = Tagged();
         // solo-vm carries one Owner tag and both Env tags.
         Run(session, "New-TagAssignment Alice solo-vm; New-TagAssignment Prod solo-vm; New-TagAssignment Test solo-vm");

         // A second Owner tag on the same VM breaks cardinality Single.
         Assert.Equal(new[] { "Core_VimService_InvalidArgument" }, Run(session, "New-TagAssignment Bob solo-vm").ErrorIds);
         // Env cannot become Single while solo-vm already carries two of its tags.
         Assert.Equal(new[] { "Core_VimService_InvalidArgument" }, Run(session, "Set-TagCategory Env -Cardinality Single").ErrorIds);
         // Undefined is refused by parameter validation before any service call.
         Assert.Equal(new[] { "ViCore_SetTagCategory_TryValidateParameterList_OnBeginProcessing_InvalidCardinality" },
            Run(session, "Set-TagCategory Env -Cardinality Undefined").ErrorIds);

         // Once Owner allows several tags, the refused assignment goes through.
         Run(session, "Set-TagCategory Owner -Cardinality Multiple; New-TagAssignment Bob solo-vm");
         Assert.Equal(new[] { "Alice solo-vm", "Bob solo-vm", "Prod solo-vm", "Test solo-vm" }, Lines(Run(session, Assignments)));
      }

      [Fact]
      public void TagsGoOnlyOnTheEntityTypesOfTheirCategory()
      {
         var session = Tagged();

         // Owner covers VMs and hosts only, so a datacenter is refused.
         Assert.Equal(new[] { "Core_VimService_InvalidArgument" }, Run(session, "New-TagAssignment Alice Paris").ErrorIds);
         Assert.Equal(new[] { "ViCore_TaggingService_InvalidEntityType" }, Run(session, "Set-TagCategory Owner -AddEntityType Planet").ErrorIds);
         // An unknown entity type fails both for an existing category and for a new one; only the
         // error ids are compared.
         Assert.Equal(new[] { "ViCore_TaggingService_InvalidEntityType" }, Run(session, "New-TagCategory Place -EntityType Planet; 'after'").ErrorIds);

         // Adding Datacenter to Owner makes Paris acceptable.
         Run(session, "Set-TagCategory Owner -AddEntityType Datacenter; New-TagAssignment Alice Paris");
         Assert.Equal(new[] { "Alice Paris" }, Lines(Run(session, Assignments)));
      }

      [Fact]
      public void OnlyManagementServersOfferTagging()
      {
         var session = NewSession();
         Run(session, ConnectLocalhost);
         // Only the host endpoint is connected, so no connected server offers tagging.
         Assert.Equal(new[] { "Core_SharedParameterHelper_NotConnectedToServerThatSupportsTagging" }, Run(session, "Get-TagCategory").ErrorIds);

         Run(session, Connect + "; " + Tags);
         Assert.Equal(new[] { "Env", "Owner" }, Lines(Run(session, "Get-TagCategory")));
         // Naming the host endpoint explicitly is refused even though a tagging server is
         // connected.
         Assert.Equal(new[] { "Core_SharedParameterHelper_TryValidateServerSupportsTagging_NotSupported" },
            Run(session, "Get-TagCategory -Server localhost").ErrorIds);
         // Per the error id, the host object comes from a different server connection than the
         // tag, and the assignment is refused.
         Assert.Equal(new[] { "Core_SharedParameterHelper_AssertSameClient_OtherServer" },
            Run(session, "New-TagAssignment Alice (Get-VMHost other.lab)").ErrorIds);
      }

      [Theory]
      [InlineData("Get-Datacenter -Tag Prod", new[] { "Paris" })]
      [InlineData("Get-Cluster -Tag Prod, Test", new[] { "Cluster01", "Cluster02" })]
      [InlineData("Get-Cluster -Location Branch -Tag Prod, Test", new[] { "Cluster02" })]
      [InlineData("Get-VMHost -Tag Alice", new[] { "node01.lab" })]
      [InlineData("Get-DatastoreCluster -Tag Te*", new[] { "Pod01" })]
      public void TheTagParametersOfTheInventoryCmdletsFilterByAssignedTags(string command, string[] expected)
      {
         var session = Tagged();
         // Five assignments over datacenters, clusters, a host and a datastore cluster for the
         // filters below.
         Run(session, "New-TagAssignment Prod Paris; New-TagAssignment Prod Cluster01; New-TagAssignment Test Cluster02; " +
            "New-TagAssignment Alice node01.lab; New-TagAssignment Test Pod01");

         // A list of tags matches objects that carry any of them, -Location narrows the search
         // further, and wildcards match tag names.
         Assert.Equal(expected, Lines(Run(session, command)));
      }
   }
}
