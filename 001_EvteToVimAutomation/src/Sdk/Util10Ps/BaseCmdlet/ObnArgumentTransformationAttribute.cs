using System;
using System.Collections.Generic;
using System.Linq;
using System.Management.Automation;
using EvteTo.VimAutomation.Sdk.Types.V1;
using EvteTo.VimAutomation.ViCore.Cmdlets.Resources;
using EvteTo.VimAutomation.ViCore.Interop.V1;

namespace EvteTo.VimAutomation.Sdk.Util10Ps.BaseCmdlet
{
   /// <summary>
   /// Object by name: a parameter of these types also takes names, with wildcards, and gets the
   /// objects of those names. A connection type's names are matched against the open connections.
   /// A plain name (no wildcard) that matches nothing stops the command when Critical is set and is
   /// dropped otherwise; a pattern that matches nothing gives nothing.
   /// </summary>
   [AttributeUsage(AttributeTargets.Property | AttributeTargets.Field)]
   public class ObnArgumentTransformationAttribute : ArgumentTransformationAttribute
   {
      private readonly Type[] _types;

      public ObnArgumentTransformationAttribute(params Type[] types)
      {
         _types = types;
      }

      public bool Critical { get; set; }

      public override object Transform(EngineIntrinsics engineIntrinsics, object inputData)
      {
         var items = LanguagePrimitives.GetEnumerable(inputData)?.Cast<object>() ?? new[] { inputData };
         var result = new List<object>();
         foreach (var item in items)
         {
            object value = item is PSObject psObject ? psObject.BaseObject : item;
            if (value is string name)
            {
               result.AddRange(FindByName(name));
            }
            else
            {
               result.Add(value);
            }
         }
         return result.ToArray();
      }

      private IEnumerable<object> FindByName(string name)
      {
         var pattern = WildcardPattern.Get(name, WildcardOptions.IgnoreCase);
         var found = Candidates().Where(c => pattern.IsMatch(c.Name)).Cast<object>().ToList();
         if (found.Count == 0 && Critical && !WildcardPattern.ContainsWildcardCharacters(name))
         {
            throw new ArgumentTransformationMetadataException(string.Format(
               Strings.Core_ObnArgumentTransformation_NotFound, string.Join(", ", _types.Select(t => t.Name)), name));
         }
         return found;
      }

      private IEnumerable<VIConnection> Candidates()
      {
         if (!_types.Any(t => typeof(VIConnection).IsAssignableFrom(t)))
         {
            return Enumerable.Empty<VIConnection>();
         }
         var clientManager = ViCoreServiceFactory.ViCoreService.ClientManager;
         return clientManager.GetConnectedServers().Cast<VIConnection>().Concat(clientManager.GetConnectedSrmServers())
            .Where(server => _types.Any(t => t.IsInstanceOfType(server)));
      }
   }
}
