using EvteTo.VimAutomation.Sdk.Types.V1;
using EvteTo.VimAutomation.ViCore.Interop.V1;
using EvteTo.VimAutomation.ViCore.Interop.V1.OSCustomization;

namespace EvteTo.VimAutomation.ViCore.Impl.V1.OSCustomization
{
   /// <summary>
   /// A customization specification the server keeps, known by its name; its Id is
   /// "CustomizationSpec-name".
   /// </summary>
   public class OSCustomizationSpecImpl : OSCustomizationSpecInterop
   {
      private readonly VIAutomation _client;

      public OSCustomizationSpecImpl(VIAutomation client, Vim.CustomizationSpecInfo info)
      {
         _client = client;
         Name = info.Name;
         OSType = info.Type;
      }

      public string Name { get; }

      public string OSType { get; }

      public string Id
      {
         get { return "CustomizationSpec-" + Name; }
      }

      public string Uid
      {
         get { return DistinguishedName.AppendRdn(_client.ConnectionId, "OSCustomizationSpec", Id); }
      }

      // Left out of what PowerShell shows.
      VIAutomation VIObjectCoreInterop.Client
      {
         get { return _client; }
      }

      public override string ToString()
      {
         return Name;
      }
   }
}
