using System.Collections;
using System.Collections.Generic;
using EvteTo.VimAutomation.Sdk.Util10;

namespace EvteTo.VimAutomation.ViCore.Util10Ps.Utils.VersionAgnostic
{
   public static class VersionAgnosticExtensions
   {
      /// <summary>
      /// MoHelper.ConvertToVersion as an extension of a collection; null stays null.
      /// </summary>
      public static List<T> ConvertToVersion<T>(this IEnumerable objects)
      {
         return MoHelper.ConvertToVersion<T>(objects);
      }
   }
}
