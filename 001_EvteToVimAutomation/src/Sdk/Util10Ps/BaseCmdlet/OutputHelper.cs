using System.Collections.Generic;
using System.Linq;
using System.Management.Automation;
using System.Reflection;
using EvteTo.VimAutomation.Sdk.Interop.V1;
using EvteTo.VimAutomation.Sdk.Types.V1;
using EvteTo.VimAutomation.Sdk.Types.V1.ErrorHandling.VimException;
using EvteTo.VimAutomation.Sdk.Util10.ErrorHandling;
using EvteTo.VimAutomation.ViCore.Cmdlets.Commands;
using ErrorCategory = EvteTo.VimAutomation.Sdk.Types.V1.ErrorHandling.VimException.ErrorCategory;

namespace EvteTo.VimAutomation.Sdk.Util10Ps.BaseCmdlet
{
   /// <summary>
   /// The objects a command wrote, by Uid, so that at its end it can tell which names or ids matched
   /// none of them.
   /// </summary>
   public class OutputHelper
   {
      private readonly Cmdlet _cmdlet;

      public OutputHelper(Cmdlet cmdlet)
      {
         _cmdlet = cmdlet;
      }

      public Dictionary<string, VIObjectCore> OutputCache { get; } = new Dictionary<string, VIObjectCore>();

      /// <summary>
      /// The ids the server already reported as not found, which are not reported again.
      /// </summary>
      internal HashSet<object> ReportedNotFound { get; } = new HashSet<object>();

      internal void Add(object obj)
      {
         if (obj is VIObjectCore written && written.Uid != null)
         {
            OutputCache[written.Uid] = written;
         }
      }

      /// <summary>
      /// Writes an error for each value (with wildcards) that matches the property (Name when null) of
      /// no object written; a Uid counts as the Id it ends with.
      /// </summary>
      public void ReportErrorIfNotFound(string[] values, PropertyInfo property = null)
      {
         property ??= typeof(VIObject).GetProperty(nameof(VIObject.Name));
         string noun = _cmdlet.GetType().GetCustomAttribute<CmdletAttribute>()?.NounName;
         foreach (var value in values ?? new string[0])
         {
            string id = DistinguishedName.GetRdnValue(value);
            var pattern = WildcardPattern.Get(id, WildcardOptions.IgnoreCase);
            if (!ReportedNotFound.Contains(id) && !OutputCache.Values.Any(o => property.DeclaringType.IsInstanceOfType(o) && pattern.IsMatch(property.GetValue(o) as string ?? "")))
            {
               CoreServiceFactory.CoreService.ErrorService.ProcessError(ExceptionHelper.CreateClientSideException(
                  "Core_OutputHelper_ReportErrorIfNotFound_ObjectNotFound", ErrorCategory.ObjectNotFound, value, null,
                  typeof(VimException), ResourceHelper.ResourceService, null, noun, property.Name, value));
            }
         }
      }
   }
}
