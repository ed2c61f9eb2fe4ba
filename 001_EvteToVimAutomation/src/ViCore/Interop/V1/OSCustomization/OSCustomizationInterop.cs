/*
 * Gives the customization specification type an interop view by joining it with VIObjectInterop.
 */
using EvteTo.VimAutomation.ViCore.Types.V1.OSCustomization;

namespace EvteTo.VimAutomation.ViCore.Interop.V1.OSCustomization
{
   public interface OSCustomizationSpecInterop : OSCustomizationSpec, VIObjectInterop
   {
   }
}
