/*
 * Tests whether a scope value shares any bit with a flag, so a combined flag matches if only part
 * of it is present.
 */
using EvteTo.VimAutomation.ViCore.Types.V1;

namespace EvteTo.VimAutomation.ViCore.Util10.Settings.Common
{
   public static class SettingsScope
   {
      public static bool IsFlagSpecified(ConfigurationScope scope, ConfigurationScope flag)
      {
         return (scope & flag) != 0;
      }
   }
}
