using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Management.Automation;
using System.Reflection;
using EvteTo.VimAutomation.Sdk.Types.V1;
using EvteTo.VimAutomation.Sdk.Types.V1.ErrorHandling.VimException;
using EvteTo.VimAutomation.Sdk.Util10;
using EvteTo.VimAutomation.Sdk.Util10Ps.BaseCmdlet;
using EvteTo.VimAutomation.ViCore.Cmdlets.Commands.Framework.DefaultValue;
using EvteTo.VimAutomation.ViCore.Cmdlets.Provider;
using EvteTo.VimAutomation.ViCore.Cmdlets.Resources;
using EvteTo.VimAutomation.ViCore.Interop.V1;
using EvteTo.VimAutomation.ViCore.Types.V1;
using EvteTo.VimAutomation.ViCore.Util10Ps.Provider;
using ErrorCategory = EvteTo.VimAutomation.Sdk.Types.V1.ErrorHandling.VimException.ErrorCategory;
using SdkObjectCore = EvteTo.VimAutomation.Sdk.Interop.V1.VIObjectCoreInterop;
using SdkTaskInterop = EvteTo.VimAutomation.Sdk.Interop.V1.Task.TaskInterop;
using TaskInterop = EvteTo.VimAutomation.ViCore.Interop.V1.Task.TaskInterop;

namespace EvteTo.VimAutomation.ViCore.Util10Ps.BaseCmdlet
{
   /// <summary>
   /// The base of the commands that work on management servers: the default connections are the
   /// session's default servers, and the work gets the client of each connection.
   /// </summary>
   public abstract class BaseCmdlet : EvteTo.VimAutomation.Sdk.Util10Ps.BaseCmdlet.BaseCmdlet
   {
      protected abstract List<TaskInterop> DoWork(VIAutomation client, List<VIObjectCoreInterop> moList);

      protected sealed override List<SdkTaskInterop> DoWork(VIConnection connection, List<SdkObjectCore> moList)
      {
         var list = moList?.Cast<VIObjectCoreInterop>().ToList();
         // Objects that came from a connection outside the chosen ones carry their own client.
         var client = (connection as VIServerInterop)?.Client ?? list?.FirstOrDefault()?.Client;
         return DoWork(client, list)?.Cast<SdkTaskInterop>().ToList();
      }

      /// <summary>
      /// Settles the ViParameter parameters first: a placeholder of Framework.DefaultValue becomes the
      /// value of the context (for a parameter of the current parameter set) or nothing (all
      /// objects); a Mandatory one of the current set that is then empty ends the command, a Critical
      /// one that was given and is empty, or one given names (ObnArgumentTransformation) none of which
      /// matched, ends the pipeline object's work. A ProviderContext parameter's placeholder is settled the same way.
      /// </summary>
      protected override void ProcessRecordErrorHandled()
      {
         foreach (var property in GetType().GetProperties())
         {
            var viParameter = property.GetCustomAttribute<ViParameterAttribute>();
            bool byName = property.IsDefined(typeof(ObnArgumentTransformationAttribute));
            if (viParameter == null && !byName && !property.IsDefined(typeof(ProviderContextAttribute)))
            {
               continue;
            }
            bool inSet = (viParameter?.ParameterSetName ?? ParameterSetName) == ParameterSetName
               && property.GetCustomAttributes<ParameterAttribute>().Any(p =>
               p.ParameterSetName == ParameterSetName || p.ParameterSetName == ParameterAttribute.AllParameterSets);
            object value = property.GetValue(this);
            if (value is DefaultMoValue || value is DefaultMoValue[])
            {
               value = inSet ? ContextValue(property) : null;
               SetParameter(property, value);
            }
            if ((viParameter?.Critical == true && value is IEnumerable given && given.IsEmpty() || ObnArgumentTransformationAttribute.MatchedNothing(value))
                && MyInvocation.BoundParameters.ContainsKey(property.Name))
            {
               // Names that matched nothing leave nothing to work on.
               return;
            }
            if (inSet && viParameter?.Mandatory == true && (value == null || (value is IEnumerable items && items.IsEmpty())))
            {
               throw new VimException("Core_BaseCmdlet_ViParameterMandatory", ErrorCategory.InvalidArgument,
                  string.Format(Strings.Core_BaseCmdlet_ViParameterMandatory, property.Name), VimExceptionSeverity.Terminating);
            }
         }
         base.ProcessRecordErrorHandled();
      }

      /// <summary>
      /// The value of a parameter left out: for a ProviderContext parameter the object of the current
      /// location, when that is in a drive of the inventory and the object fits the parameter (or, with
      /// SearchUp, the nearest object above it that fits); else the host of the context for a
      /// VmHostContextParameter; else nothing.
      /// </summary>
      private object ContextValue(PropertyInfo property)
      {
         var type = property.PropertyType.IsArray ? property.PropertyType.GetElementType() : property.PropertyType;
         var context = property.GetCustomAttribute<ProviderContextAttribute>();
         var location = SessionState.Path.CurrentLocation;
         var item = context != null && location.Drive is InventoryDriveInfo drive ? drive.GetContextItem(location.ProviderPath, type, context.SearchUp) : null;
         if (item == null && !property.IsDefined(typeof(VmHostContextParameterAttribute)))
         {
            return null;
         }
         var found = item != null ? new List<object> { item } : (ConnectionListFromParameter ?? TryGetDefaultConnectionList()).OfType<VIServerInterop>()
            .Select(server => server.Client.InventoryService.GetVMHostStream(null, null, true, null, null, null, null, null).Take(2).ToList())
            .Where(hosts => hosts.Count == 1)
            .Select(hosts => (object)hosts[0])
            .ToList();
         if (found.Count == 0)
         {
            return null;
         }
         if (!property.PropertyType.IsArray)
         {
            return found[0];
         }
         var array = Array.CreateInstance(type, found.Count);
         Array.Copy(found.ToArray(), array, found.Count);
         return array;
      }

      /// <summary>
      /// The session's default servers; with none the command ends with the not-connected error.
      /// </summary>
      protected override List<VIConnection> TryGetDefaultConnectionList()
      {
         var defaults = SessionStateManager.GetDefaultVIServersFromPSVariable(SessionState);
         if (defaults.Length == 0)
         {
            MessageHelper.ThrowNotConnectedError();
         }
         return defaults.Cast<VIConnection>().ToList();
      }

      /// <summary>
      /// The action of a confirmation that sets these properties.
      /// </summary>
      protected string GetConfirmMessage(params string[] propertyNames)
      {
         return string.Format(Strings.Core_BaseCmdlet_GetConfirmMessage, string.Join(", ", propertyNames));
      }

      /// <summary>
      /// The connections of the command's Server parameter (a property of that name holding servers),
      /// or null when it was not given.
      /// </summary>
      public override List<VIConnection> ConnectionListFromParameter
      {
         get { return GetConnectionListFromParameter(GetType().GetProperty("Server")?.GetValue(this) as VIServer[]); }
      }

      /// <summary>
      /// The connections of a Server parameter, or null when it was not given.
      /// </summary>
      protected internal static List<VIConnection> GetConnectionListFromParameter(VIServer[] servers)
      {
         return servers?.Cast<VIConnection>().ToList();
      }
   }
}
