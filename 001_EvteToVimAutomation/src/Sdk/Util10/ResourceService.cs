using System.Globalization;
using System.Resources;

namespace EvteTo.VimAutomation.Sdk.Util10
{
   /// <summary>
   /// Texts of one resource file, looked up by key; a missing key gives the key itself.
   /// </summary>
   public class ResourceService
   {
      private readonly ResourceManager _resourceManager;

      public ResourceService(ResourceManager resourceManager)
      {
         _resourceManager = resourceManager;
      }

      public string GetString(string key)
      {
         return _resourceManager.GetString(key, CultureInfo.CurrentUICulture) ?? key;
      }

      public string GetString(string key, params object[] args)
      {
         return string.Format(GetString(key), args);
      }
   }
}
