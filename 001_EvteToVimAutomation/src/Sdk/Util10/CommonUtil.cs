using System.Collections.Generic;
using System.Linq;

namespace EvteTo.VimAutomation.Sdk.Util10
{
   public static class CommonUtil
   {
      public static T FirstOrDefault<T>(IEnumerable<T> items)
      {
         return items.FirstOrDefault();
      }

      public static List<TTo> UpcastList<TFrom, TTo>(IEnumerable<TFrom> items) where TFrom : TTo
      {
         return items.Select(item => (TTo)item).ToList();
      }
   }
}
