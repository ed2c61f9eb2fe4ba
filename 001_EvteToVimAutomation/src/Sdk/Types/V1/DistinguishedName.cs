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

      public static bool IsDistinguishedName(string text)
      {
         return text != null && text.Length > 2 && text[0] == '/' && text[text.Length - 1] == '/' && text.Contains('=');
      }

      /// <summary>
      /// The name less its last part: the object's parent ("/VIServer=.../VirtualMachine=VirtualMachine-1/").
      /// </summary>
      public static string GetParentDn(string dn)
      {
         return dn.Substring(0, dn.LastIndexOf('/', dn.Length - 2) + 1);
      }

      /// <summary>
      /// The type of the name's last part.
      /// </summary>
      public static string GetRdnKey(string dn)
      {
         string rdn = LastRdn(dn);
         return rdn.Substring(0, rdn.IndexOf('='));
      }

      /// <summary>
      /// The value of the name's last part.
      /// </summary>
      public static string GetRdnValue(string dn)
      {
         string rdn = LastRdn(dn);
         return rdn.Substring(rdn.IndexOf('=') + 1);
      }

      private static string LastRdn(string dn)
      {
         return dn.Substring(GetParentDn(dn).Length).TrimEnd('/');
      }
   }
}
