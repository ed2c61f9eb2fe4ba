using EvteTo.VimAutomation.Sdk.Types.V1;

namespace EvteTo.VimAutomation.ViCore.Types.V1.OSCustomization
{
   /// <summary>
   /// A specification the server keeps for customizing a new VM's guest; OSType is Windows or Linux.
   /// </summary>
   public interface OSCustomizationSpec : VIObject
   {
      string OSType { get; }
   }
}
