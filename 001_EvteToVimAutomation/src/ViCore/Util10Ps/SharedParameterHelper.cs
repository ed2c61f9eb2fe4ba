using System.Management.Automation;

namespace EvteTo.VimAutomation.ViCore.Util10Ps
{
   public static class SharedParameterHelper
   {
      /// <summary>
      /// The file system path of a path that may be relative to the session's current location.
      /// </summary>
      public static string GetAbsoluteFilePath(PathIntrinsics sessionPath, string filePath)
      {
         return sessionPath.GetUnresolvedProviderPathFromPSPath(filePath);
      }
   }
}
