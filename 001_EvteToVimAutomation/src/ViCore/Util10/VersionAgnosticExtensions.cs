using System.Collections;
using System.Collections.Generic;
using EvteTo.VimAutomation.Sdk.Util10;

namespace EvteTo.VimAutomation.ViCore.Util10
{
   /// <summary>
   /// MoHelper.ConvertToVersion as extensions of an object and of a collection; null stays null.
   /// </summary>
   public static class VersionAgnosticExtensions
   {
      public static T ConvertToVersion<T>(this object obj)
      {
         return MoHelper.ConvertToVersion<T>(obj);
      }

      public static List<T> ConvertToVersion<T>(this IEnumerable objects)
      {
         return MoHelper.ConvertToVersion<T>(objects);
      }
   }
}
