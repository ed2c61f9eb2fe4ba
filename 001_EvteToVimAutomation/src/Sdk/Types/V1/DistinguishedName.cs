namespace EvteTo.VimAutomation.Sdk.Types.V1
{
   /// <summary>
   /// Distinguished names of the form "/Type=value/Type=value/": the first part names the
   /// connection, so the connection of any object can be read from its Uid.
   /// </summary>
   public static class DistinguishedName
   {
      public static string AppendRdn(string parentDn, string type, string value)
      {
         return (parentDn ?? "/") + type + "=" + value + "/";
      }

      public static string GetConnectionDn(string dn)
      {
         if (string.IsNullOrEmpty(dn))
         {
            return null;
         }
         int end = dn.IndexOf('/', 1);
         return end < 0 ? dn : dn.Substring(0, end + 1);
      }
   }
}
