using System.Linq;
using System.Management.Automation;
using System.Management.Automation.Provider;
using EvteTo.VimAutomation.Sdk.Types.V1.ErrorHandling.VimException;
using EvteTo.VimAutomation.ViCore.Cmdlets.Resources;
using EvteTo.VimAutomation.ViCore.Interop.V1;
using EvteTo.VimAutomation.ViCore.Interop.V1.DatastoreManagement;
using EvteTo.VimAutomation.ViCore.Types.V1.DatastoreManagement;
using EvteTo.VimAutomation.ViCore.Util10Ps.BaseCmdlet;
using ErrorCategory = EvteTo.VimAutomation.Sdk.Types.V1.ErrorHandling.VimException.ErrorCategory;

namespace EvteTo.VimAutomation.ViCore.Cmdlets.Provider.DatastoreProvider
{
   /// <summary>
   /// The datastore provider: a drive over a datastore (New-PSDrive -PSProvider Datastore -Root \
   /// -Location datastore1), or without -Location over the root folder of the default server, where
   /// a datacenter holds its datastores by name. Get-ChildItem, Get-Item, Test-Path and Set-Location
   /// walk the folders and files of the datastores.
   /// </summary>
   [CmdletProvider("Datastore", ProviderCapabilities.Filter)]
   public class DatastoreCmdletProvider : NavigationCmdletProvider
   {
      /// <summary>
      /// The drive of the path. For a provider path ("Datastore::store:\Lab") PowerShell hands no drive of the
      /// provider; the root of each drive is its name ("store:"), so the path tells its drive.
      /// </summary>
      private DatastoreDriveInfo Drive(string path)
      {
         return PSDriveInfo as DatastoreDriveInfo ?? ProviderInfo.Drives.OfType<DatastoreDriveInfo>()
            .FirstOrDefault(drive => path.StartsWith(drive.Root, System.StringComparison.OrdinalIgnoreCase));
      }

      protected override object NewDriveDynamicParameters()
      {
         return new DatastoreDynamicParams();
      }

      protected override PSDriveInfo NewDrive(PSDriveInfo drive)
      {
         var root = (VIObjectCoreInterop) ((DatastoreDynamicParams) DynamicParameters)?.Datastore;
         if (root == null)
         {
            var server = SessionStateManager.GetDefaultVIServersFromPSVariable(SessionState).FirstOrDefault();
            if (server == null)
            {
               ThrowTerminatingError(new VimException("Core_BaseCmdlet_NotConnectedError", ErrorCategory.ConnectionError,
                  Strings.Core_BaseCmdlet_NotConnectedError).ErrorRecord);
            }
            root = InventoryViewService.GetServerRootFolder(server);
         }
         // The root names the drive ("store:"), so that the provider paths of the items tell their drive.
         return new DatastoreDriveInfo(drive.Name, drive.Provider, drive.Name + ":", drive.Description, drive.Credential, root);
      }

      protected override bool IsValidPath(string path)
      {
         return true;
      }

      protected override bool ItemExists(string path)
      {
         return Drive(path).IsItemExists(path);
      }

      protected override bool IsItemContainer(string path)
      {
         return Drive(path).IsItemContainer(path);
      }

      protected override bool HasChildItems(string path)
      {
         return Drive(path).GetChildItems(path, false, true, null).Count > 0;
      }

      protected override void GetItem(string path)
      {
         WriteItemObject(Drive(path).GetItem(path), path, Drive(path).IsItemContainer(path));
      }

      protected override void GetChildItems(string path, bool recurse)
      {
         foreach (var child in Drive(path).GetChildItems(path, recurse, false, Filter))
         {
            WriteItemObject(child.Value, child.Key, !(child.Value is DatastoreFile));
         }
      }

      protected override void GetChildNames(string path, ReturnContainers returnContainers)
      {
         foreach (var child in Drive(path).GetChildItems(path, false, true, Filter))
         {
            WriteItemObject(InventoryViewService.Parts(child.Key).Last(), child.Key, !(child.Value is DatastoreFile));
         }
      }
   }
}
