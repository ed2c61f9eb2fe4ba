using EvteTo.VimAutomation.Sdk.Types.V1;

namespace EvteTo.VimAutomation.ViCore.Types.V1.OSCustomization
{
   /// <summary>
   /// The settings a new VM's guest system is customized with.
   /// </summary>
   public interface OSCustomizationSpec : VIObject
   {
   }
}
