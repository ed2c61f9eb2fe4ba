/*
 * Inside views of libraries and items; ContentLibrary is qualified because the enclosing namespace
 * shares its name.
 */
using EvteTo.VimAutomation.ViCore.Types.V1.ContentLibrary;

namespace EvteTo.VimAutomation.ViCore.Interop.V1.ContentLibrary
{
   public interface ContentLibraryInterop : Types.V1.ContentLibrary.ContentLibrary, VIObjectInterop
   {
   }

   public interface ContentLibraryItemInterop : ContentLibraryItem, VIObjectInterop
   {
   }
}
