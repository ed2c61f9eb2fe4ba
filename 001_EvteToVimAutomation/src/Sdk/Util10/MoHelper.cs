using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace EvteTo.VimAutomation.Sdk.Util10
{
   public static class MoHelper
   {
      /// <summary>
      /// The object as the given type of the module (public and Interop types are one object).
      /// </summary>
      public static T ConvertToVersion<T>(object obj)
      {
         return (T)obj;
      }

      /// <summary>
      /// The objects as the given type; null stays null.
      /// </summary>
      public static List<T> ConvertToVersion<T>(IEnumerable objects)
      {
         return objects?.Cast<T>().ToList();
      }
   }
}
