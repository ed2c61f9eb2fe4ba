namespace EvteTo.VimAutomation.ViCore.Types.V1
{
   /// <summary>
   /// An object from outside the module that mirrors a view of a management server: Get-View takes it
   /// through its RelatedObject parameter and writes the view it gives (with the named properties, all
   /// of them when null); a lookup that fails throws.
   /// </summary>
   public interface ViewBaseMirroredObject
   {
      Vim.ViewBase GetVIView(string[] property);
   }
}
