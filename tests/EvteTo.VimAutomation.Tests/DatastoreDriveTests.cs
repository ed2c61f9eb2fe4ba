/*
 * Tests the Datastore drive provider through two drives made by Drives in each test: store at the
 * inventory root, and ds rooted at the local1 datastore. The tests then read names, paths and
 * Test-Path answers as text. RunInDrives connects a new session before making the drives, because
 * store works over the default server. The last test covers the errors for a non-datastore
 * -Location and for a session with no connection.
 */
using System.Linq;
using Xunit;

namespace EvteTo.VimAutomation.Tests
{
   /// <summary>
   /// The datastore provider on the 127.0.0.1 server of test-inventory.xml: the drive "store" over the
   /// default server's datacenters, the drive "ds" over the datastore local1 (notes.txt, vm1/vm1.vmdk,
   /// vm1/logs/run.log beside the files of the VMs), and the object of the current location as
   /// the value of parameters left out.
   /// </summary>
   public class DatastoreDriveTests : TestSession
   {
      /// <summary>
      /// The ds drive's -Location is the object that Get-Item returns through store, so store must
      /// exist before ds is created.
      /// </summary>
      private const string Drives = "New-PSDrive store -PSProvider Datastore -Root \\ | Out-Null; " +
         "New-PSDrive ds -PSProvider Datastore -Root \\ -Location (Get-Item store:\\Lab\\local1) | Out-Null; ";

      private static string[] Lines(Result result) => result.Output.Select(o => o.ToString()).ToArray();

      /// <summary>
      /// Each call uses its own runspace, so drives and the current location never carry over from
      /// one test to the next.
      /// </summary>
      private Result RunInDrives(string command)
      {
         var session = NewSession();
         Run(session, Connect);
         return Run(session, Drives + command);
      }

      [Fact]
      public void ADriveOverADatastoreWalksItsFoldersAndFiles()
      {
         // Output order: the two children of vm1, then the Id of notes.txt written with its
         // datastore in brackets, then the Test-Path answer.
         var result = RunInDrives("dir ds:\\vm1 | % Name; (Get-Item ds:\\notes.txt).Id; Test-Path ds:\\vm1\\logs\\run.log");

         Assert.Equal(new[] { "logs", "vm1.vmdk", "[local1] notes.txt", "True" }, Lines(result));
      }

      /// <summary>
      /// Paths under store pass through folders such as Europe, datacenters such as Lab, and
      /// datastores such as shared1 and local1 before reaching files. Lab\Pod01 and a top-level
      /// Paris give False, while Europe\Paris is a container. -PathType Container tells the folder
      /// vm1 apart from the file vm1.vmdk.
      /// </summary>
      [Theory]
      [InlineData("ds:\\", "True")]
      [InlineData("ds:\\vm1\\logs", "True")]
      [InlineData("ds:\\vm1\\nosuch", "False")]
      [InlineData("ds:\\nosuch\\run.log", "False")]
      [InlineData("ds:\\vm1 -PathType Container", "True")]
      [InlineData("ds:\\vm1\\vm1.vmdk -PathType Container", "False")]
      [InlineData("store:\\Europe\\Paris -PathType Container", "True")]
      [InlineData("store:\\Lab\\Pod01", "False")]
      [InlineData("store:\\Lab\\shared1", "True")]
      [InlineData("store:\\Lab\\local1\\vm1\\logs\\run.log", "True")]
      [InlineData("store:\\Paris", "False")]
      public void PathsAreWalkedThroughFoldersDatacentersAndDatastores(string path, string exists)
      {
         Assert.Equal(new[] { exists }, Lines(RunInDrives("Test-Path " + path)));
      }

      [Theory]
      [InlineData("dir ds:\\vm1 -Recurse", new[] { "ds:/vm1/vm1.vmdk", "ds:/vm1/logs", "ds:/vm1/logs/run.log" })]
      [InlineData("dir store:\\Lab\\local1 -Recurse -Filter *.log", new[] { "store:/Lab/local1/vm1/logs/run.log" })]
      [InlineData("dir store:\\Europe -Recurse", new[] { "store:/Europe/Paris" })]
      public void ChildItemsKeepThePathsOfTheirFolders(string command, string[] paths)
      {
         // The provider prefix up to :: is removed and backslashes become slashes, so each PSPath
         // compares as a plain drive path such as ds:/vm1/logs.
         var result = RunInDrives(command + " | % { $_.PSPath -replace '^.*::', '' -replace '\\\\', '/' }");

         // Both sides are sorted because the order of a recursive listing is not asserted.
         Assert.Equal(paths.OrderBy(p => p), Lines(result).OrderBy(p => p));
      }

      [Fact]
      public void PipedItemsAndTheirPathsFindTheirDrive()
      {
         // Items piped as objects, and a PSPath given literally, resolve to the drive they came
         // from. The listing of vm1 through store and the one through ds give the same two names.
         var result = RunInDrives("dir store:\\Lab\\local1\\vm1 | Get-Item | % Name; Get-Item ds:\\vm1 | dir | % Name; " +
            "Test-Path -LiteralPath (Get-Item store:\\Lab\\local1).PSPath");

         Assert.Equal(new[] { "logs", "vm1.vmdk", "logs", "vm1.vmdk", "True" }, Lines(result));
      }

      [Fact]
      public void AFilterAboveDatastoresKeepsTheItemsOfMatchingNames()
      {
         // Under Lab, -Filter s* keeps shared1 and drops local1. A recursive listing from the root
         // with *.log reaches run.log through datacenters and datastores.
         var result = RunInDrives("dir store:\\Lab -Filter s* | % Name; dir store:\\ -Recurse -Filter *.log | % Name");

         Assert.Equal(new[] { "shared1", "run.log" }, Lines(result));
      }

      /// <summary>
      /// After cd, cmdlets take the location's object: Lab as the location of Get-VMHost, Europe
      /// for Get-Datacenter, and the datastore behind ds for Get-VMHost (5 hosts) and for
      /// Move-Datastore, even from a subfolder.
      /// </summary>
      [Theory]
      [InlineData("cd store:\\Lab; (Get-VMHost -NoRecursion).Name", new[] { "solo.lab" })]
      [InlineData("cd store:\\Europe; (Get-Datacenter).Name", new[] { "Paris" })]
      [InlineData("cd ds:\\vm1; (Get-VMHost).Count", new[] { "5" })]
      [InlineData("cd ds:\\vm1\\logs; Move-Datastore -Destination Storage | % Name", new[] { "local1" })]
      public void ParametersLeftOutTakeTheObjectOfTheCurrentLocation(string command, string[] expected)
      {
         Assert.Equal(expected, Lines(RunInDrives(command)));
      }

      [Fact]
      public void ADriveNeedsADatastoreOrADefaultServer()
      {
         // A VMHost given as -Location is refused with a message that it must be a datastore.
         var result = RunInDrives("New-PSDrive x -PSProvider Datastore -Root \\ -Location (Get-VMHost solo.lab)");
         Assert.Contains("must be a datastore", result.Streams.Error.Single().ToString());

         // In a session with no connection, even a drive without -Location fails with
         // NotConnectedError.
         result = Run(NewSession(), "New-PSDrive x -PSProvider Datastore -Root \\");
         Assert.Equal(new[] { "Core_BaseCmdlet_NotConnectedError" }, result.ErrorIds);
      }
   }
}
