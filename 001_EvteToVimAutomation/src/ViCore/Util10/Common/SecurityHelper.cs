using System;

namespace EvteTo.VimAutomation.ViCore.Util10.Common
{
   public static class SecurityHelper
   {
      /// <summary>
      /// An elevated administrator on Windows, root elsewhere.
      /// </summary>
      public static bool IsCurrentUserAdministrator()
      {
         return Environment.IsPrivilegedProcess;
      }
   }
}
