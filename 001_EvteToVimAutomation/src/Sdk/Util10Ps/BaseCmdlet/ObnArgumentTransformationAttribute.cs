using System;
using System.Collections.Generic;
using System.Linq;
using System.Management.Automation;
using System.Reflection;
using System.Runtime.CompilerServices;
using EvteTo.VimAutomation.Sdk.Types.V1;
using EvteTo.VimAutomation.Sdk.Types.V1.ErrorHandling.VimException;
using EvteTo.VimAutomation.Sdk.Util10.ErrorHandling;
using EvteTo.VimAutomation.ViCore.Cmdlets.Commands;
using EvteTo.VimAutomation.ViCore.Cmdlets.Resources;
using EvteTo.VimAutomation.ViCore.Interop.V1;
using ErrorCategory = EvteTo.VimAutomation.Sdk.Types.V1.ErrorHandling.VimException.ErrorCategory;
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
   /// A plain name (no wildcard) that matches nothing stops the command when Critical is set, or when
   /// nothing matched and the parameter cannot be left empty; otherwise the command writes it as an error
   /// before its work, which skips a parameter none of whose names matched. A pattern that matches nothing
   /// gives nothing. A parameter that takes one object stops the command when its names match none or several.
   /// </summary>
   [AttributeUsage(AttributeTargets.Property | AttributeTargets.Field)]
   public class ObnArgumentTransformationAttribute : ArgumentTransformationAttribute
   {
      // The objects found by name, which the base keeps only on the command's servers.
      private static readonly ConditionalWeakTable<object, object> FoundByName = new ConditionalWeakTable<object, object>();

      // The empty lists of names that matched nothing, which leave the command nothing to work on.
      private static readonly ConditionalWeakTable<object, object> NoneMatched = new ConditionalWeakTable<object, object>();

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
      /// as it is when a later transformation of the parameter takes names, for the command to look up there.
      /// </summary>
      public string ContextPrincipalName { get; set; }

      public override object Transform(EngineIntrinsics engineIntrinsics, object inputData)
      {
         var (command, property, named) = BoundParameter(engineIntrinsics);
         var takers = Takers(command, property, named, out bool piped);
         var items = LanguagePrimitives.GetEnumerable(inputData)?.Cast<object>() ?? new[] { inputData };
         var result = new List<object>();
         var names = new List<string>();
         var notFound = new List<string>();
         foreach (var item in items)
         {
            object value = item is PSObject psObject ? psObject.BaseObject : item;
            if (value is string name)
            {
               var found = FindByName(name, engineIntrinsics.SessionState);
               names.Add(name);
               if (found.Count == 0 && (ContextPrincipalName != null && !Critical
                   && (property == null || property.GetCustomAttributes<ArgumentTransformationAttribute>().Count() > 1)
                   || takers.Any(other => other.Name != property.Name && TakesName(other, name, piped, engineIntrinsics.SessionState))))
               {
                  // Left as it is, for a later transformation or for another parameter that takes it.
                  found.Add(name);
               }
               else if (found.Count == 0 && !WildcardPattern.ContainsWildcardCharacters(name))
               {
                  notFound.Add(name);
               }
               result.AddRange(found);
            }
            else
            {
               result.Add(value);
            }
         }
         bool one = property?.PropertyType.IsArray == false;
         bool mayBeEmpty = property != null && !one && !property.GetCustomAttributes<ParameterAttribute>().Any(p => p.Mandatory)
            && !property.IsDefined(typeof(ValidateNotNullOrEmptyAttribute));
         if (notFound.Count > 0 && (Critical || result.Count == 0 && !mayBeEmpty) || one && result.Count == 0 && names.Count > 0)
         {
            throw Error(Strings.Core_ObnArgumentTransformation_NotFound, notFound.Count > 0 ? notFound : names);
         }
         if (one && result.Count > 1 && names.Count > 0)
         {
            throw Error(Strings.Core_ObnArgumentTransformation_MoreThanOne, names);
         }
         // A piped name that none of the parameters taking it finds is reported once, with the types of them all.
         string typeNames = piped && takers.Count > 0 ? string.Join(", ", takers.Select(p => p.GetCustomAttribute<ObnArgumentTransformationAttribute>())
            .Where(lookup => lookup != null).SelectMany(lookup => lookup._types).Select(t => t.Name).Distinct()) : TypeNames;
         (command as BaseCmdlet)?.BindingErrors.AddRange(notFound.Select(name => ExceptionHelper.CreateClientSideException(
            "Core_ObnArgumentTransformation_NotFound", ErrorCategory.ObjectNotFound, name, null, typeof(VimException),
            ResourceHelper.ResourceService, null, typeNames, name)));
         var elementType = property?.PropertyType.GetElementType();
         if (elementType != null && result.All(elementType.IsInstanceOfType))
         {
            // A list of the parameter's own type binds in PowerShell's first pass, which converts nothing, before another
            // parameter at its position takes the text its own way (Get-View's Id).
            var list = Array.CreateInstance(elementType, result.Count);
            Array.Copy(result.ToArray(), list, result.Count);
            if (result.Count == 0 && names.Count > 0)
            {
               NoneMatched.AddOrUpdate(list, null);
            }
            return list;
         }
         // One object also binds to a parameter that takes one.
         return result.Count == 1 ? result[0] : result.ToArray();
      }

      /// <summary>
      /// Whether the value of a parameter is the list of names that matched nothing.
      /// </summary>
      public static bool MatchedNothing(object value)
      {
         return value != null && NoneMatched.TryGetValue(value, out _);
      }

      private string TypeNames => string.Join(", ", _types.Select(t => t.Name));

      private ArgumentTransformationMetadataException Error(string text, IEnumerable<string> names)
      {
         return new ArgumentTransformationMetadataException(string.Format(text, TypeNames, string.Join(", ", names)));
      }

      /// <summary>
      /// The command whose parameter is bound and that parameter, the command's property with this attribute, and
      /// whether the command line names the argument: PowerShell binds the named arguments before the others, and
      /// keeps them among its unbound ones while it does. PowerShell hands a transformation none of these, nor do its
      /// public command metadata hold this instance; the command is its engine's current command processor's. Nulls
      /// (and not named) where that cannot be read.
      /// </summary>
      private (object Command, PropertyInfo Property, bool Named) BoundParameter(EngineIntrinsics engineIntrinsics)
      {
         const BindingFlags nonPublic = BindingFlags.NonPublic | BindingFlags.Instance;
         object context = typeof(EngineIntrinsics).GetField("_context", nonPublic)?.GetValue(engineIntrinsics);
         object processor = context?.GetType().GetProperty("CurrentCommandProcessor", nonPublic)?.GetValue(context);
         object command = processor?.GetType().GetProperty("Command", nonPublic)?.GetValue(processor);
         var property = command?.GetType().GetProperties().FirstOrDefault(p =>
            p.GetCustomAttribute<ObnArgumentTransformationAttribute>() is { } other && other._types.SequenceEqual(_types)
            && other.Critical == Critical && other.ContextPrincipalName == ContextPrincipalName);
         object binder = processor?.GetType().GetProperty("CmdletParameterBinderController", nonPublic)?.GetValue(processor);
         bool named = (binder?.GetType().GetProperty("UnboundArguments", nonPublic)?.GetValue(binder) as System.Collections.IEnumerable)?
            .Cast<object>().Any(argument => argument.GetType().GetProperty("ParameterNameSpecified", nonPublic)?.GetValue(argument) is true) == true;
         return (command, property, named);
      }

      /// <summary>
      /// The parameter and those PowerShell tries its argument on as well, in the command's order: from the command line,
      /// for an argument it does not name, those at its position, of which it binds one; a pipeline object (piped), those
      /// that take the pipeline and that the command line did not give, of which it binds each that takes the object.
      /// </summary>
      private static List<PropertyInfo> Takers(object command, PropertyInfo property, bool named, out bool piped)
      {
         var commandLine = (command as BaseCmdlet)?.CommandLineParameters;
         piped = commandLine != null;
         var positions = property?.GetCustomAttributes<ParameterAttribute>().Select(p => p.Position).Where(p => p >= 0).ToList();
         return property == null ? new List<PropertyInfo>() : command.GetType().GetProperties().Where(other => other.Name == property.Name
            || other.GetCustomAttributes<ParameterAttribute>().Any(p => commandLine == null ? !named && positions.Contains(p.Position)
               : p.ValueFromPipeline && !commandLine.Contains(other.Name))).ToList();
      }

      /// <summary>
      /// Whether another parameter takes the name in place of this one: it finds the name, or, at the same position,
      /// reads the text its own way (a transformation that is no lookup by name).
      /// </summary>
      private static bool TakesName(PropertyInfo other, string name, bool piped, SessionState sessionState)
      {
         var lookup = other.GetCustomAttribute<ObnArgumentTransformationAttribute>();
         return lookup != null ? lookup.FindByName(name, sessionState).Count > 0 : !piped && other.IsDefined(typeof(ArgumentTransformationAttribute));
      }

      private List<object> FindByName(string name, SessionState sessionState)
      {
         var pattern = WildcardPattern.Get(name, WildcardOptions.IgnoreCase);
         return Candidates().Where(c => pattern.IsMatch(c.Name)).Cast<object>().Concat(FoundObjects(name, sessionState)).ToList();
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
         var found = ViCore.Util10Ps.BaseCmdlet.SessionStateManager.GetDefaultVIServersFromPSVariable(sessionState)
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
