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
   }
}
