using EvteTo.VimAutomation.Sdk.Util10;
using EvteTo.VimAutomation.ViCore.Cmdlets.Resources;

namespace EvteTo.VimAutomation.ViCore.Cmdlets.Commands
{
   /// <summary>
   /// The cmdlets' texts (Resources/Strings.resx), looked up by key.
   /// </summary>
   public static class ResourceHelper
   {
      public static ResourceService ResourceService { get; } = new ResourceService(Strings.ResourceManager);
   }
}
