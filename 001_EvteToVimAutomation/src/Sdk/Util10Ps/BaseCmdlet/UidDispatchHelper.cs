using System.Linq;
using EvteTo.VimAutomation.Sdk.Types.V1;

namespace EvteTo.VimAutomation.Sdk.Util10Ps.BaseCmdlet
{
   /// <summary>
   /// The values of a command's Id parameter for the work on one connection: a Uid goes only to the
   /// connection it starts with, as the plain id it ends with when SimplifyIds is set; a plain id goes
   /// to every connection.
   /// </summary>
   public class UidDispatchHelper
   {
      public bool SimplifyIds { get; set; } = true;

      internal string[] IdsOf(string[] ids, string connectionId)
      {
         return ids.Where(id => !IsUid(id) || DistinguishedName.GetConnectionDn(id) == connectionId)
            .Select(id => SimplifyIds && IsUid(id) ? DistinguishedName.GetRdnValue(id) : id)
            .ToArray();
      }

      private static bool IsUid(string id)
      {
         return id != null && id.StartsWith("/");
      }
   }
}
