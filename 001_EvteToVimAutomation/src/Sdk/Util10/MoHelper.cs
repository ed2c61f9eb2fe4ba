using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace EvteTo.VimAutomation.Sdk.Util10
{
   /// <summary>
   /// The inside (interop) view of objects that cmdlets take as their public types: the objects the
   /// module hands out implement both. Null stays null.
   /// </summary>
   public static class MoHelper
   {
      public static T ConvertToVersion<T>(object obj)
      {
         return obj == null ? default : (T)obj;
      }

      public static List<T> ConvertToVersion<T>(IEnumerable objects)
      {
         return objects?.Cast<T>().ToList();
      }
   }
}
