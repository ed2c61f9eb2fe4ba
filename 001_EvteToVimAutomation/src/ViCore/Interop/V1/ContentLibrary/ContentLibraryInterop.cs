using EvteTo.VimAutomation.ViCore.Types.V1.ContentLibrary;

namespace EvteTo.VimAutomation.ViCore.Interop.V1.ContentLibrary
{
   public interface ContentLibraryItemInterop : ContentLibraryItem, VIObjectInterop
   {
   }
}
