using System.Collections.Generic;
using System.Linq;
using System.Management.Automation;

namespace EvteTo.VimAutomation.Sdk.Util10Ps
{
   public static partial class CommonUtil
   {
      /// <summary>
      /// The patterns of the values, with PowerShell's wildcards, matched without regard to case.
      /// </summary>
      public static List<WildcardPattern> CreateMatcher(IEnumerable<string> values)
      {
         return values.Select(value => WildcardPattern.Get(value, WildcardOptions.IgnoreCase)).ToList();
      }

      public static bool MatchAny(List<WildcardPattern> matcher, string value)
      {
         return value != null && matcher.Any(pattern => pattern.IsMatch(value));
      }
   }
}
