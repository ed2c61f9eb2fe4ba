using System.Linq;
using System.Text.RegularExpressions;
using EvteTo.VimAutomation.Sdk.Types.V1;
using EvteTo.VimAutomation.Sdk.Types.V1.ErrorHandling.VimException;
using EvteTo.VimAutomation.ViCore.Cmdlets.Resources;
using EvteTo.VimAutomation.ViCore.Impl.V1.DatastoreManagement;
using EvteTo.VimAutomation.ViCore.Impl.V1.Inventory;
using EvteTo.VimAutomation.ViCore.Interop.V1;

namespace EvteTo.VimAutomation.ViCore.Util10
{
   /// <summary>
   /// Checks of parameter values that several commands share; a value that fails one throws.
   /// </summary>
   public static partial class SharedParameterHelper
   {
      /// <summary>
      /// Datastores can go into a datacenter, a datastore cluster or a folder of datastores, and into nothing else.
      /// </summary>
      public static void TryValidateDatastoreParentContainer(VIObjectInterop container)
      {
         if (container is FolderImpl folder ? !folder.View.ChildType.Contains("Datastore") : !(container is DatacenterImpl || container is DatastoreClusterImpl))
         {
            throw ExceptionHelper.NewInvalidArgument("Core_SharedParameterHelper_TryValidateDatastoreParentContainer_InvalidFolder",
               "Destination", container.Name);
         }
      }

      // The addresses the platform lets a user give an adapter: 00:50:56:00:00:00 to 00:50:56:3F:FF:FF.
      private static readonly Regex StaticMacAddress = new Regex("^00:50:56:[0-3][0-9A-F](:[0-9A-F]{2}){2}$", RegexOptions.IgnoreCase);

      public static void TryValidateStaticMacAddress(string macAddress)
      {
         if (!StaticMacAddress.IsMatch(macAddress))
         {
            throw ExceptionHelper.NewInvalidArgument("Core_SharedParameterHelper_TryValidateStaticMacAddress_InvalidMacAddress", "MacAddress", macAddress);
         }
      }

      /// <summary>
      /// The object (named name, as the error names it too) must come from the client's connection.
      /// </summary>
      public static void AssertSameClient(VIObjectCoreInterop obj, string name, VIAutomation client)
      {
         AssertSameClient(obj, client);
      }
   }
}
