using EvteTo.VimAutomation.ViCore.Interop.V1;

namespace EvteTo.VimAutomation.ViCore.Util10.Utils
{
   public static class GenericServerCallHelper
   {
      /// <summary>
      /// The name by which messages to the user name the object.
      /// </summary>
      public static string GetViObjectFriendlyName(VIObjectInterop viObject)
      {
         return viObject.Name;
      }
   }
}
