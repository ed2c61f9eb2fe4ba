using System;
using System.Collections.Generic;
using System.Linq;
using System.Management.Automation;
using System.Runtime.CompilerServices;
using EvteTo.VimAutomation.Sdk.Types.V1;
using EvteTo.VimAutomation.ViCore.Cmdlets.Resources;
using EvteTo.VimAutomation.ViCore.Interop.V1;
using VIObjectCoreInterop = EvteTo.VimAutomation.Sdk.Interop.V1.VIObjectCoreInterop;

namespace EvteTo.VimAutomation.Sdk.Util10Ps.BaseCmdlet
{
   /// <summary>
   /// Object by name: a parameter of these types also takes names, with wildcards, and gets the
   /// objects of those names. A connection type's names are matched against the open connections;
   /// other names go to the Finders on each default server of the session (every kind of ViewConverter;
   /// alarm definitions, host profiles, customization specifications, snapshots, the hosts' switches, port
   /// groups and NICs, tags and tag categories, content library items), and the base keeps the objects on
   /// the command's servers (OnConnections).
   /// A plain name (no wildcard) that matches nothing stops the command when Critical is set and is
   /// dropped otherwise; a pattern that matches nothing gives nothing.
   /// </summary>
   [AttributeUsage(AttributeTargets.Property | AttributeTargets.Field)]
   public class ObnArgumentTransformationAttribute : ArgumentTransformationAttribute
   {
      // The objects found by name, which the base keeps only on the command's servers.
      private static readonly ConditionalWeakTable<object, object> FoundByName = new ConditionalWeakTable<object, object>();

      /// <summary>
      /// What looks up the objects of a name (with wildcards) on one server; the objects of the
      /// parameter's types are kept. A family whose objects are not in the inventory adds its finder.
      /// </summary>
      public static readonly List<Func<VIAutomation, string, IEnumerable<object>>> Finders =
         new List<Func<VIAutomation, string, IEnumerable<object>>>
         {
            (client, name) => client.InventoryService.GetInventory(null, new[] { name }, null, true),
            (client, name) => client.AlarmService.GetAlarmDefinition(name).Concat<object>(client.SystemManagementService.GetVMHostProfile(name)),
            (client, name) => client.VmService.GetOSCustomizationSpec(new[] { name }),
            (client, name) => client.VmService.GetSnapshot(new[] { name }),
            (client, name) => client.VirtualNetworkService.GetHostNetworkObjects(name),
            EvteTo.VimAutomation.ViCore.Impl.V1.Service.TaggingServiceImpl.FindByName,
            (client, name) => client.ContentLibraryService.GetContentLibraryItemStream(new[] { name }, null),
         };

      private readonly Type[] _types;

      public ObnArgumentTransformationAttribute(params Type[] types)
      {
         _types = types;
      }

      public bool Critical { get; set; }

      /// <summary>
      /// The parameter whose object the names are looked up in: a name that matches nothing on the servers is left
      /// as it is, for the command to look up there.
      /// </summary>
      public string ContextPrincipalName { get; set; }

      public override object Transform(EngineIntrinsics engineIntrinsics, object inputData)
      {
         var items = LanguagePrimitives.GetEnumerable(inputData)?.Cast<object>() ?? new[] { inputData };
         var result = new List<object>();
         foreach (var item in items)
         {
            object value = item is PSObject psObject ? psObject.BaseObject : item;
            if (value is string name)
            {
               result.AddRange(FindByName(name, engineIntrinsics.SessionState));
            }
            else
            {
               result.Add(value);
            }
         }
         // One object also binds to a parameter that takes one.
         return result.Count == 1 ? result[0] : result.ToArray();
      }

      private IEnumerable<object> FindByName(string name, SessionState sessionState)
      {
         var pattern = WildcardPattern.Get(name, WildcardOptions.IgnoreCase);
         var found = Candidates().Where(c => pattern.IsMatch(c.Name)).Cast<object>().Concat(FoundObjects(name, sessionState)).ToList();
         if (found.Count == 0 && ContextPrincipalName != null)
         {
            return new object[] { name };
         }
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

      private IEnumerable<object> FoundObjects(string name, SessionState sessionState)
      {
         if (_types.All(t => typeof(VIConnection).IsAssignableFrom(t)))
         {
            return Enumerable.Empty<object>();
         }
         var found = ViCore.Util10Ps.BaseCmdlet.SessionStateManager.GetDefaultVISeversFromPSVariable(sessionState)
            .Where(server => server.IsConnected)
            .SelectMany(server => Finders.SelectMany(find => find(server.Client, name)))
            .Where(obj => _types.Any(t => t.IsInstanceOfType(obj)))
            .ToList();
         found.ForEach(obj => FoundByName.AddOrUpdate(obj, null));
         return found;
      }

      /// <summary>
      /// The objects, less those found by name on servers other than the connections.
      /// </summary>
      public static IList<VIObjectCoreInterop> OnConnections(IList<VIObjectCoreInterop> moList, List<VIConnection> connections)
      {
         return moList?.Where(mo => !FoundByName.TryGetValue(mo, out _)
            || connections.Any(c => c.Uid == DistinguishedName.GetConnectionDn(mo.Uid))).ToList();
      }
   }
}
