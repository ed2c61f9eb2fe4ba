using System.Collections;
using System.Linq;

namespace EvteTo.VimAutomation.Sdk.Util10
{
   /// <summary>
   /// Texts of values for messages.
   /// </summary>
   public static partial class FormattingHelper
   {
      /// <summary>
      /// The items, comma-separated.
      /// </summary>
      public static string EnumerableToString(IEnumerable items)
      {
         return string.Join(", ", items.Cast<object>());
      }
   }
}
