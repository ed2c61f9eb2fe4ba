using EvteTo.VimAutomation.ViCore.Interop.V1;
using EvteTo.VimAutomation.ViCore.Interop.V1.OSCustomization;

namespace EvteTo.VimAutomation.ViCore.Impl.V1.OSCustomization
{
   /// <summary>
   /// A customization specification the server keeps, known by its name; its Id is
   /// "CustomizationSpec-name".
   /// </summary>
   public class OSCustomizationSpecImpl : VIObjectCoreImpl, OSCustomizationSpecInterop
   {
      public OSCustomizationSpecImpl(VIAutomation client, Vim.CustomizationSpecInfo info) : base(client, "CustomizationSpec-" + info.Name, "OSCustomizationSpec")
      {
         Name = info.Name;
         OSType = info.Type;
      }

      public string Name { get; }

      public string OSType { get; }

      public override string ToString()
      {
         return Name;
      }
   }
}
