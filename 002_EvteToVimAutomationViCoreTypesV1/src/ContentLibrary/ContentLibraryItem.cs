using EvteTo.VimAutomation.Sdk.Types.V1;

namespace EvteTo.VimAutomation.ViCore.Types.V1.ContentLibrary
{
   /// <summary>
   /// An item of a content library.
   /// </summary>
   public interface ContentLibraryItem : VIObject
   {
   }
}
