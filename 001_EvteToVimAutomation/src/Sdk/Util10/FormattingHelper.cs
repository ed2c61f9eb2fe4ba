using System.Collections;
using System.Collections.Generic;
using System.Linq;
using EvteTo.VimAutomation.Sdk.Types.V1;

namespace EvteTo.VimAutomation.Sdk.Util10
{
   public static class FormattingHelper
   {
      /// <summary>
      /// The names, as a confirmation message lists them: "web01, db01".
      /// </summary>
      public static string NamesToString(IEnumerable<NamedObject> objects)
      {
         return string.Join(", ", objects.Select(obj => obj.Name));
      }

      /// <summary>
      /// The items, comma-separated.
      /// </summary>
      public static string EnumerableToString(IEnumerable items)
      {
         return string.Join(", ", items.Cast<object>());
      }
   }
}
