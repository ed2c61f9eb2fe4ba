using System.Linq;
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
      /// Datastores can go into a datacenter, a datastore cluster or a folder of datastores.
      /// </summary>
      public static void TryValidateDatastoreParentContainer(VIObjectInterop container)
      {
         if (container is FolderImpl folder && !folder.View.ChildType.Contains("Datastore"))
         {
            throw ExceptionHelper.NewInvalidArgument("Core_SharedParameterHelper_TryValidateDatastoreParentContainer_InvalidFolder",
               "Destination", folder.Name);
         }
      }
   }
}
