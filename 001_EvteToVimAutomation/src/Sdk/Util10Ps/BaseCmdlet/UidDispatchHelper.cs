using System.Linq;
using System.Management.Automation;
using EvteTo.VimAutomation.Sdk.Types.V1;

namespace EvteTo.VimAutomation.Sdk.Util10Ps.BaseCmdlet
{
   /// <summary>
   /// How the command's Id parameter reaches its work: with SimplifyIds (the default) the Uids among
   /// its values become the Ids they end with, which the services look up; a command that reads the
   /// Uids themselves turns it off.
   /// </summary>
   public class UidDispatchHelper
   {
      public bool SimplifyIds { get; set; } = true;

      internal void Simplify(Cmdlet cmdlet)
      {
         var id = cmdlet.GetType().GetProperty("Id");
         if (SimplifyIds && id?.PropertyType == typeof(string[]) && id.CanWrite && id.IsDefined(typeof(ParameterAttribute), true)
             && id.GetValue(cmdlet) is string[] values && values.Any(DistinguishedName.IsDistinguishedName))
         {
            id.SetValue(cmdlet, values.Select(v => DistinguishedName.GetRdnValue(v)).ToArray());
         }
      }
   }
}
