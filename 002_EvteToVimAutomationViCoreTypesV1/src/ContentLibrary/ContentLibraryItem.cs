using EvteTo.VimAutomation.Sdk.Types.V1;

namespace EvteTo.VimAutomation.ViCore.Types.V1.ContentLibrary
{
   /// <summary>
   /// An item of a content library; ItemType is the server's kind of item (ovf, vm-template, iso, file).
   /// </summary>
   public interface ContentLibraryItem : VIObject
   {
      ContentLibrary ContentLibrary { get; }

      string ItemType { get; }
   }
}
