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
      /// The value of the name's part of the type, or of its last part when type is null (null when
      /// it has none); a plain id (no distinguished name) is its own value.
      /// </summary>
      public static string GetRdnValue(string dn, string type = null)
      {
         if (string.IsNullOrEmpty(dn) || dn[0] != '/')
         {
            return dn;
         }
         var parts = dn.Trim('/').Split('/').Select(part => part.Split(new[] { '=' }, 2)).Where(part => part.Length == 2);
         return (type == null ? parts.LastOrDefault() : parts.LastOrDefault(part => part[0] == type))?[1];
      }
   }
}
