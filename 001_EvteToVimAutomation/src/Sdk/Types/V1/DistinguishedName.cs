using System.Linq;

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

      public static bool IsDistinguishedName(string text)
      {
         return text != null && text.StartsWith("/") && text.EndsWith("/") && text.Contains("=");
      }

      /// <summary>
      /// The value of the name's part of that type (of its last part when the type is null); null when it has none. A
      /// plain id, no distinguished name, is its own value.
      /// </summary>
      public static string GetRdnValue(string dn, string type = null)
      {
         if (!IsDistinguishedName(dn))
         {
            return dn;
         }
         var parts = dn.Trim('/').Split('/').Select(part => part.Split(new[] { '=' }, 2)).Where(part => part.Length == 2);
         return (type == null ? parts.LastOrDefault() : parts.FirstOrDefault(part => part[0] == type))?[1];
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

      private static string LastRdn(string dn)
      {
         return dn.Substring(GetParentDn(dn).Length).TrimEnd('/');
      }
   }
}
