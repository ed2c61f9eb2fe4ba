/*
 * Runs PowerShell text for Get-View, Get-VIObjectByVIView, Get-View's view-type completion and
 * Move-Datastore in runspaces that TestSession provides, then checks the output and the error ids.
 * Most tests start with Connected, which opens a new session and runs the Connect script in it.
 * When both is set, that session also runs ConnectLocalhost, so lookups reach two servers. Strings
 * drops nulls, turns output into text and sorts it, so order is ignored; tests that need nulls or
 * order in place read result.Output themselves. Error ids are compared as whole arrays, so an
 * extra or repeated error also fails a test.
 */
using System.Linq;
using System.Management.Automation.Runspaces;
using Xunit;

namespace EvteTo.VimAutomation.Tests
{
   /// <summary>
   /// Get-View, Get-VIObjectByVIView, the completion of Get-View's view types and Move-Datastore on the
   /// inventory of test-inventory.xml, and the rules they rest on: search roots and filters, properties,
   /// related objects, ids and names found on none or some of the servers, moves the server refuses.
   /// </summary>
   public class ViewTests : TestSession
   {
      // An object of another module that mirrors a view; without one its lookup fails.
      private const string MirrorClass = @"
class Mirror : EvteTo.VimAutomation.ViCore.Types.V1.ViewBaseMirroredObject {
   [EvteTo.Vim.ViewBase] $View
   Mirror([EvteTo.Vim.ViewBase] $view) { $this.View = $view }
   [EvteTo.Vim.ViewBase] GetVIView([string[]] $property) { if ($null -eq $this.View) { throw 'no view' }; return $this.View }
}
";

      // A client of the library outside the module, logged in to 127.0.0.1 at a port that no other test
      // connects to, so that the process holds no connection of the module for it.
      private const string OwnClient = "$client = [EvteTo.Vim.VimClientImpl]::new(); $null = $client.Connect('https://127.0.0.1:8443/sdk'); " +
         "$null = $client.Login('tester', 'Test#Pass1'); ";

      /// <summary>
      /// Each call opens a new session through NewSession. With both set, the two connect scripts
      /// run as one script joined by ';', so later commands see both servers, as the two names for
      /// HostSystem-host-1 show.
      /// </summary>
      private Runspace Connected(bool both = false)
      {
         var session = NewSession();
         Run(session, both ? Connect + ";" + ConnectLocalhost : Connect);
         return session;
      }

      /// <summary>
      /// Nulls are dropped before ToString, and the text is sorted. For example, output node02.lab,
      /// null, node01.lab becomes [node01.lab, node02.lab].
      /// </summary>
      private static string[] Strings(Result result) => result.Output.Where(o => o != null).Select(o => o.ToString()).OrderBy(s => s).ToArray();

      [Theory]
      [InlineData("Get-VMHost node01.lab, solo.lab | Get-View | % MoRef", new[] { "HostSystem-host-1", "HostSystem-host-2" })]
      [InlineData("Get-View -VIObject Lab, 127.0.0.1 | % MoRef", new[] { "Datacenter-datacenter-1", "ServiceInstance-ServiceInstance" })]
      [InlineData("Get-View -Id HostSystem-host-4, ServiceInstance | % MoRef", new[] { "HostSystem-host-4", "ServiceInstance-ServiceInstance" })]
      [InlineData("Get-View -Id Datastore-datastore-1 | % { $_.GetType().FullName + ' ' + $_.Name }", new[] { "EvteTo.Vim.Datastore local1" })]
      [InlineData("Get-View solo-vm | % MoRef", new[] { "VirtualMachine-vm-1" })]
      [InlineData("Get-View HostSystem-host-4 | % MoRef", new[] { "HostSystem-host-4" })]
      public void GetViewGetsTheViewsOfObjectsAndIds(string command, string[] expected)
      {
         // MoRef prints as type-value, such as HostSystem-host-4. A bare ServiceInstance id comes
         // back as ServiceInstance-ServiceInstance, and a positional name or id works like -Id or
         // -VIObject.
         var result = Run(Connected(), command);

         Assert.Equal(expected, Strings(result));
         Assert.Empty(result.ErrorIds);
      }

      [Theory]
      [InlineData("-ViewType HostSystem -SearchRoot Datacenter-datacenter-1 -Filter @{ Name = '^node0[12]' }", new[] { "node01.lab", "node02.lab" })]
      [InlineData("-ViewType hostsystem -Filter @{ 'Runtime.ConnectionState' = 'notResponding' }", new[] { "node03.lab" })]
      [InlineData("-ViewType ClusterComputeResource -SearchRoot Folder-group-h1", new[] { "Cluster02" })]
      [InlineData("-ViewType ResourcePool -SearchRoot ClusterComputeResource-domain-c1 -Filter @{ Name = 'o' }", new[] { "Production", "Resources" })]
      [InlineData("-ViewType Datastore -SearchRoot Datacenter-datacenter-2", new string[0])]
      public void ViewTypesAreSearchedUnderTheSearchRootAndFiltered(string parameters, string[] expected)
      {
         // Filter values act as patterns: '^node0[12]' keeps node01 and node02, and 'o' keeps both
         // Production and Resources. The lowercase hostsystem shows that view type names match
         // without regard to case. A search root holding no datastores gives no output and no
         // error.
         Assert.Equal(expected, Strings(Run(Connected(), "Get-View " + parameters + " | % Name")));
      }

      [Theory]
      [InlineData("Get-View -ViewType HostSystem -SearchRoot Folder-nosuch", "Client20_MoServiceImpl_GetNetInteropEntityView_InvalidBeginEntity")]
      [InlineData("Get-View -ViewType HostSystem -Filter @{ Name = 1 }", "Core_GetVIView_TryGetFilterParam_InvalidValue")]
      [InlineData("Get-View -ViewType Task", "ParameterArgumentValidationError")]
      [InlineData("Get-View -ViewType NoSuchView", "ParameterArgumentTransformationError")]
      public void SearchesThatCannotBeMadeEndTheCommand(string command, string errorId)
      {
         // Each case writes nothing and ends with exactly one error id. The causes are an unknown
         // search root, a non-string filter value, the view type Task, and an unknown view type
         // name.
         var result = Run(Connected(), command);

         Assert.Empty(result.Output);
         Assert.Equal(new[] { errorId }, result.ErrorIds);
      }

      [Fact]
      public void PropertyFetchesOnlyTheNamedProperties()
      {
         // Parent is not requested, so it reads as null. Of Runtime only ConnectionState is
         // filled, so HealthSystemRuntime stays null.
         var result = Run(Connected(), "Get-View -ViewType HostSystem -Filter @{ Name = 'solo' } -Property Name, Runtime.ConnectionState | " +
            "% { $_.Name; $null -eq $_.Parent; $_.Runtime.ConnectionState; $null -eq $_.Runtime.HealthSystemRuntime }");

         // Booleans stay as bools so they compare equal to true; everything else is compared as
         // text.
         Assert.Equal(new object[] { "solo.lab", true, "connected", true }, result.Output.Select(o => o.BaseObject is bool b ? b : (object)o.ToString()));
      }

      [Fact]
      public void IdsFoundOnNoServerAreReportedOnceAtTheEnd()
      {
         // host-1 exists on both servers and gives other.lab and solo.lab. host-99 exists on
         // neither, and it gives one error naming it rather than one error per server.
         var result = Run(Connected(both: true), "Get-View -Id HostSystem-host-1, HostSystem-host-99 | % Name");

         Assert.Equal(new[] { "other.lab", "solo.lab" }, Strings(result));
         Assert.Equal(new[] { "Core_GetView_WriteNotFoundError" }, result.ErrorIds);
         Assert.Contains("'HostSystem-host-99'", result.Streams.Error[0].ToString());
      }

      [Fact]
      public void RelatedObjectsGiveTheirViewsAndFailingOnesAreReported()
      {
         // The first mirror wraps host-3's view and returns it. The second holds null, so its
         // GetVIView throws, and only that object is reported.
         var result = Run(Connected(), MirrorClass + "Get-View -RelatedObject ([Mirror]::new((Get-View -Id HostSystem-host-3))), ([Mirror]::new($null)) | % Name");

         Assert.Equal(new[] { "node02.lab" }, Strings(result));
         Assert.Equal(new[] { "Core_GetView_RelatedObject_ViError" }, result.ErrorIds);
      }

      [Theory]
      [InlineData("Get-View -ViewType Datastore | Get-VIObjectByVIView", new[] { "local1", "shared1" })]
      [InlineData("Get-VIObjectByVIView -MORef ServiceInstance-ServiceInstance, Datacenter-datacenter-2", new[] { "127.0.0.1", "Paris" })]
      [InlineData("Get-View $global:DefaultVIServer | Get-VIObjectByVIView | % Uid", new[] { "/VIServer=tester@127.0.0.1:443/" })]
      public void GetVIObjectByVIViewGivesTheModulesObjects(string command, string[] expected)
      {
         // The server's own view maps back to a server object whose Uid carries the user, host and
         // port 443.
         Assert.Equal(expected, Strings(Run(Connected(), command)));
      }

      [Fact]
      public void ViewsOfAnOwnClientConnectWithItsSessionUntilItEnds()
      {
         // This session never runs Connect, so the module's only connection is the one the script
         // below makes.
         var session = NewSession();

         // The library client fetches the hosts itself. Get-VIObjectByVIView then adds a server at
         // port 8443 to DefaultVIServers, which the Uid in the output shows. -ErrorAction Stop
         // turns any conversion error into a stop.
         var result = Run(session, OwnClient + "$client.FindEntityViews([EvteTo.Vim.HostSystem], $null, $null, $null) | Get-VIObjectByVIView -ErrorAction Stop | % Name; " +
            "$global:DefaultVIServers | % Uid");
         Assert.Equal(new[] { "/VIServer=tester@127.0.0.1:8443/", "node01.lab", "node02.lab", "node03.lab", "paris01", "solo.lab" }, Strings(result));

         // The view's own client logs out, so converting the same view finds no session: nothing
         // is written and NoSession is reported.
         result = Run(session, "$view = Get-View -Id HostSystem-host-1; $view.Client.Logout(); $view | Get-VIObjectByVIView");
         Assert.Empty(result.Output);
         Assert.Equal(new[] { "Core_GetViObjectByViView_GetMoListFromCmdletParameter_NoSession" }, result.ErrorIds);
      }

      [Fact]
      public void AnIdMissingOnOneServerIsReportedAndTheOthersGoOn()
      {
         // host-2 is found on only one server. That server's node01.lab is written, and the other
         // server's failed lookup is reported without stopping the command.
         var result = Run(Connected(both: true), "Get-VIObjectByVIView -MORef HostSystem-host-2");

         Assert.Equal(new[] { "node01.lab" }, Strings(result));
         Assert.Equal(new[] { "Core_VimService_ById_ManagedObjectNotFound" }, result.ErrorIds);
      }

      [Fact]
      public void TabCompletesTheViewTypesOfGetViewAndTheRestAsBefore()
      {
         var session = NewSession();
         // Runs TabExpansion2 with the cursor at the end of the input and returns the sorted
         // completion texts.
         string[] Complete(string input) => Strings(Run(session, $"(TabExpansion2 '{input}' {input.Length}).CompletionMatches.CompletionText"));

         Assert.Equal(new[] { "ClusterComputeResource" }, Complete("Get-View -ViewType cl"));
         Assert.Contains("HostSystem", Complete("Get-View -ViewType "));
         // The view-type list offers HostSystem but leaves out ManagedEntity.
         Assert.DoesNotContain("ManagedEntity", Complete("Get-View -ViewType "));
         // View type names appear only for Get-View -ViewType: Get-VMHost -Name gets none, and
         // command names still complete.
         Assert.DoesNotContain("HostSystem", Complete("Get-VMHost -Name Ho"));
         Assert.Contains("Get-VMHost", Complete("Get-VMHo"));
      }

      [Theory]
      [InlineData("Pod01", "Pod01", "Pod01")]
      [InlineData("Storage", "Storage", null)]
      [InlineData("(Get-Datacenter Lab)", "datastore", null)]
      public void MoveDatastoreMovesItIntoTheDestination(string destination, string parent, string datastoreCluster)
      {
         // The destination is a datastore cluster, a folder or a datacenter. A datacenter puts
         // local1 under its folder named datastore. The two reads after the move give the new
         // parent's name and the cluster's name, which is null outside a cluster.
         var result = Run(Connected(), $"Move-Datastore local1 -Destination {destination} | % Name; " +
            "(Get-View -Id (Get-View -Id Datastore-datastore-1).Parent).Name; (Get-DatastoreCluster -Datastore local1).Name");

         // Output is neither sorted nor stripped of nulls, so the missing cluster is checked in
         // its place.
         Assert.Equal(new[] { "local1", parent, datastoreCluster }, result.Output.Select(o => o?.ToString()));
         Assert.Empty(result.ErrorIds);
      }

      [Fact]
      public void MoveDatastoreAsksFirstWithConfirm()
      {
         var session = Connected();
         // With the answer N, the single prompt declines the move, so local1 gets no cluster and
         // nothing is written.
         Host.Answer = 'N';

         var result = Run(session, "Move-Datastore local1 -Destination Pod01 -Confirm; (Get-DatastoreCluster -Datastore local1).Name");

         Assert.Equal(1, Host.Prompts);
         Assert.Empty(Strings(result));
      }

      [Theory]
      [InlineData("Move-Datastore local1 -Destination Paris", "Core_VimService_InvalidArgument")]
      [InlineData("Move-Datastore local1 -Destination Apps", "Core_SharedParameterHelper_TryValidateDatastoreParentContainer_InvalidFolder")]
      [InlineData("Move-Datastore local1 -Destination (Get-Datacenter -Server localhost)", "Core_StorageService_MoveDatastore_DestinationNotFound")]
      [InlineData("Move-Datastore -Destination Storage", "Core_BaseCmdlet_ViParameterMandatory")]
      public void MovesThatCannotBeMadeAreReportedAndMoveNothing(string command, string errorId)
      {
         var result = Run(Connected(both: true), command +
            "; (Get-View -Server 127.0.0.1 -Id (Get-View -Server 127.0.0.1 -Id Datastore-datastore-1).Parent).Name");

         Assert.Equal(new[] { errorId }, result.ErrorIds);
         Assert.Equal(new[] { "datastore" }, Strings(result));
      }
   }
}
