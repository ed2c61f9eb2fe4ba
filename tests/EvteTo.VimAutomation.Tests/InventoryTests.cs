/*
 * Checks the inventory getters by comparing the names their results hold. Each test runs script
 * text in a session from Connected, or, where lookups must span two servers, in a session that
 * runs Connect and ConnectLocalhost together. Names reduces each result to a sorted list, so the
 * asserts do not depend on output order. RelatedClass is PowerShell source prepended to a script
 * to define a class built on the four related-object types, so the cmdlets can be given objects
 * that are not their own inventory types.
 */
using System.Linq;
using System.Management.Automation.Runspaces;
using Xunit;

namespace EvteTo.VimAutomation.Tests
{
   /// <summary>
   /// Get-Datacenter, Get-Cluster, Get-VMHost and Get-DatastoreCluster on the inventory of
   /// test-inventory.xml, and the rules they share: locations with and without recursion, related
   /// objects, names and ids that match nothing, names of objects on the chosen servers.
   /// </summary>
   public class InventoryTests : TestSession
   {
      // An object of another module that knows its related inventory objects.
      private const string RelatedClass = @"
using namespace EvteTo.VimAutomation.ViCore.Types.V1.RelatedObject
using namespace EvteTo.VimAutomation.ViCore.Types.V1.Inventory
using namespace EvteTo.VimAutomation.ViCore.Types.V1.DatastoreManagement
using namespace System.Collections.Generic
class Related : DatacenterRelatedObject, ClusterRelatedObject, VMHostRelatedObject, DatastoreClusterRelatedObject {
   [object[]] $Objects
   Related([object[]] $objects) { $this.Objects = $objects }
   [IEnumerable[Datacenter]] ToDatacenter() { return [Datacenter[]]@($this.Objects | Where-Object { $_ -is [Datacenter] }) }
   [IEnumerable[Cluster]] ToCuster() { return [Cluster[]]@($this.Objects | Where-Object { $_ -is [Cluster] }) }
   [IEnumerable[VMHost]] ToVMHost() { return [VMHost[]]@($this.Objects | Where-Object { $_ -is [VMHost] }) }
   [IEnumerable[DatastoreCluster]] ToDatastoreCluster() { return [DatastoreCluster[]]@($this.Objects | Where-Object { $_ -is [DatastoreCluster] }) }
}
";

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
      /// A plain string output is taken as it is, and any other object gives its Name property. For
      /// example, "node01.lab Connected" passes through whole, and the list is then sorted with the
      /// default string order.
      /// </summary>
      private static string[] Names(Result result) =>
         result.Output.Select(o => o.BaseObject as string ?? (string)o.Properties["Name"].Value).OrderBy(n => n).ToArray();

      [Fact]
      public void GetDatacenterGetsTheDatacentersOfTheInventory()
      {
         Assert.Equal(new[] { "Lab", "Paris" }, Names(Run(Connected(), "Get-Datacenter")));
      }

      [Fact]
      public void GetClusterGetsTheClustersUnderADatacenter()
      {
         Assert.Equal(new[] { "Cluster01", "Cluster02" }, Names(Run(Connected(), "Get-Datacenter Lab | Get-Cluster")));
      }

      [Fact]
      public void GetVMHostGetsTheHostsInTheirStates()
      {
         // Each host becomes a single string of name and state, so Names keeps it whole and sorts
         // it by host name.
         var result = Run(Connected(), "Get-VMHost | ForEach-Object { $_.Name + ' ' + $_.State }");

         Assert.Equal(new[] { "node01.lab Connected", "node02.lab Maintenance", "node03.lab NotResponding", "paris01 Disconnected", "solo.lab Connected" },
            Names(result));
      }

      [Fact]
      public void GetDatastoreClusterGetsTheDatastoreClustersOfAVM()
      {
         Assert.Equal(new[] { "Pod01" }, Names(Run(Connected(), "Get-DatastoreCluster -VM app01")));
      }

      [Theory]
      [InlineData("Get-Datacenter -Location Datacenters", new[] { "Lab", "Paris" })]
      [InlineData("Get-Datacenter -Location Datacenters -NoRecursion", new[] { "Lab" })]
      [InlineData("Get-Cluster -Location Lab", new[] { "Cluster01", "Cluster02" })]
      [InlineData("Get-Cluster -Location Lab -NoRecursion", new[] { "Cluster01" })]
      [InlineData("Get-VMHost -Location Lab -NoRecursion", new[] { "solo.lab" })]
      [InlineData("Get-VMHost -Location Branch, Paris", new[] { "node03.lab", "paris01" })]
      [InlineData("Get-DatastoreCluster -Location Paris", new string[0])]
      public void LocationsAreSearchedThroughOrForTheirChildren(string command, string[] expected)
      {
         // Without -NoRecursion the whole subtree under a location is searched. With it, only
         // direct children count: Datacenters gives only Lab, Lab gives only Cluster01, and
         // solo.lab is Lab's one direct host. Paris holds no datastore cluster, so that case is
         // empty.
         Assert.Equal(expected, Names(Run(Connected(), command)));
      }

      [Theory]
      [InlineData("Get-Datacenter -VMHost paris01", new[] { "Paris" })]
      [InlineData("Get-Datacenter -VM app01 -Cluster Cluster02", new[] { "Lab" })]
      [InlineData("Get-Datacenter -VM app01 -VMHost paris01", new string[0])]
      [InlineData("Get-Cluster -VM app01, solo-vm", new[] { "Cluster01" })]
      [InlineData("Get-Cluster -VMHost node03.lab, node01.lab", new[] { "Cluster01", "Cluster02" })]
      [InlineData("Get-VMHost node03.lab | Get-Cluster", new[] { "Cluster02" })]
      [InlineData("Get-VMHost -VM solo-vm", new[] { "solo.lab" })]
      [InlineData("Get-VMHost -Datastore Pod01", new[] { "node01.lab", "node02.lab" })]
      [InlineData("Get-VMHost -Datastore shared1 -State Maintenance", new[] { "node02.lab" })]
      [InlineData("Get-VMHost -ResourcePool Production", new[] { "node01.lab" })]
      [InlineData("Get-VMHost -DistributedSwitch DSwitch01", new[] { "node01.lab", "node03.lab" })]
      [InlineData("Get-DatastoreCluster -Template tpl01", new[] { "Pod01" })]
      [InlineData("Get-DatastoreCluster -Datastore local1", new string[0])]
      public void RelatedObjectsFilterTheResult(string command, string[] expected)
      {
         // Filters given together narrow each other: app01 with Cluster02 gives Lab, but app01
         // with paris01 gives nothing, and -State Maintenance narrows shared1's hosts to
         // node02.lab. An empty result here comes with no error.
         var result = Run(Connected(), command);

         Assert.Equal(expected, Names(result));
         Assert.Empty(result.ErrorIds);
      }

      [Theory]
      [InlineData("Get-Cluster nosuch, Cluster0*", new[] { "Cluster01", "Cluster02" }, "nosuch")]
      [InlineData("Get-Datacenter Lab -Location Europe", new string[0], "Lab")]
      [InlineData("Get-DatastoreCluster none*", new string[0], "none*")]
      [InlineData("Get-VMHost -Id HostSystem-host-2, HostSystem-host-99", new[] { "node01.lab" }, "HostSystem-host-99")]
      [InlineData("Get-Datacenter -Id Folder-group-d2", new string[0], "Folder-group-d2")]
      [InlineData("Get-DatastoreCluster -Id StoragePod-group-p1, StoragePod-x", new[] { "Pod01" }, "StoragePod-x")]
      public void NamesAndIdsThatMatchNothingAreReportedOnce(string command, string[] expected, string missing)
      {
         // Both servers are connected, so names and ids are looked up on both. One that is found
         // on neither gives exactly one ObjectNotFound error quoting it, wildcards included
         // ('none*'), while the ones that are found still come out. 'Lab -Location Europe' reports
         // Lab because it is not under that location.
         var session = NewSession();
         Run(session, Connect + ";" + ConnectLocalhost);

         var result = Run(session, command);

         Assert.Equal(expected, Names(result));
         Assert.Equal(new[] { "Core_OutputHelper_ReportErrorIfNotFound_ObjectNotFound" }, result.ErrorIds);
         Assert.Contains("'" + missing + "'", result.Streams.Error[0].ToString());
      }

      [Fact]
      public void LocationsOfOtherTypesAreReportedAndLeftOut()
      {
         var session = Connected();

         // A host is the wrong type of location, so it is reported with InvalidLocation and
         // skipped, while Paris still gives paris01.
         var result = Run(session, "Get-VMHost -Location (Get-VMHost solo.lab), (Get-Datacenter Paris)");
         Assert.Equal(new[] { "paris01" }, Names(result));
         Assert.Equal(new[] { "Core_ContainerCmdletBase_TryValidateParameterListEx_InvalidLocation" }, result.ErrorIds);

         // A cluster is rejected as a datastore-cluster location; only the first error id is
         // checked.
         result = Run(session, "Get-DatastoreCluster -Location (Get-Cluster Cluster01)");
         Assert.Empty(result.Output);
         Assert.Equal("Core_GetDatastoreCluster_TryValidateParameterList_OnProcessRecord_InvalidLocation", result.ErrorIds[0]);
      }

      [Theory]
      [InlineData("Get-Datacenter", "Paris")]
      [InlineData("Get-Cluster", "Cluster02")]
      [InlineData("Get-VMHost", "node02.lab")]
      [InlineData("Get-DatastoreCluster", "Pod01")]
      public void RelatedObjectsOfOtherModulesGiveTheirObjectsOfTheKind(string command, string expected)
      {
         // RelatedClass is defined within the same script and then given one object of each kind.
         // Each cmdlet takes only the object of its own kind from that mix.
         var result = Run(Connected(), RelatedClass +
            "$related = [Related]::new(@(Get-Datacenter Paris; Get-Cluster Cluster02; Get-VMHost node02.lab; Get-DatastoreCluster Pod01)); " +
            command + " -RelatedObject $related");

         Assert.Equal(new[] { expected }, Names(result));
      }

      [Fact]
      public void NamesOfObjectsAreLookedUpOnTheChosenOrDefaultServers()
      {
         var session = NewSession();
         // With both servers connected, Lab's hosts include other.lab from localhost. -Server
         // localhost limits the lookup to that server, where Lab has the host other.lab but no
         // cluster.
         Run(session, Connect + ";" + ConnectLocalhost);

         Assert.Equal(new[] { "node01.lab", "node02.lab", "node03.lab", "other.lab", "solo.lab" }, Names(Run(session, "Get-VMHost -Location Lab")));
         Assert.Equal(new[] { "other.lab" }, Names(Run(session, "Get-VMHost -Location Lab -Server localhost")));
         Assert.Empty(Run(session, "Get-Cluster -Location Lab -Server localhost").Output);
      }
   }
}
