using EvteTo.VimAutomation.Sdk.Types.V1;

namespace EvteTo.VimAutomation.ViCore.Types.V1.ContentLibrary
{
   /// <summary>
   /// A content library of a server: a store of templates, images and files.
   /// </summary>
   public interface ContentLibrary : VIObject
   {
   }
}
