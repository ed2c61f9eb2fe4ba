namespace EvteTo.VimAutomation.ViCore.Util10.Common
{
   /// <summary>
   /// Sizes in MB and GB (1 GB = 1024 MB); a size in GB becomes whole MB, rounded up.
   /// </summary>
   public static class UnitConverter
   {
      public static decimal ConvertMBToGB(long megabytes)
      {
         return megabytes / 1024m;
      }

      public static long ConvertGBToMB(decimal gigabytes)
      {
         return (long)decimal.Ceiling(gigabytes * 1024m);
      }
   }
}
