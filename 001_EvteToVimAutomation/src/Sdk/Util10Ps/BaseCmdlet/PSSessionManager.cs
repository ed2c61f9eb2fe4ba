using System;
using System.Linq;
using System.Management.Automation;
using System.Management.Automation.Host;
using EvteTo.VimAutomation.Sdk.Types.V1;

namespace EvteTo.VimAutomation.Sdk.Util10Ps.BaseCmdlet
{
   /// <summary>
   /// The default servers of one kind, kept in a session variable (such as "global:DefaultSrmServers"),
   /// newest first.
   /// </summary>
   public class PSSessionManager<T> where T : VIConnection
   {
      private readonly string _variableName;

      public PSSessionManager(string variableName)
      {
         _variableName = variableName;
      }

      public T[] GetDefaultServersFromPSVariable(SessionState sessionState)
      {
         object value = sessionState.PSVariable.GetValue(_variableName);
         var items = LanguagePrimitives.GetEnumerable(value)?.Cast<object>() ?? new[] { value };
         return items.Select(item => item is PSObject psObject ? psObject.BaseObject : item)
            .OfType<T>()
            .ToArray();
      }

      /// <summary>
      /// Puts the server first, in place of an earlier object of the same connection.
      /// </summary>
      public void AddServerToDefaultServersPSVariables(T server, SessionState sessionState, PSHost host)
      {
         var others = GetDefaultServersFromPSVariable(sessionState).Where(s => s.Uid != server.Uid);
         sessionState.PSVariable.Set(_variableName, new[] { server }.Concat(others).ToArray());
      }

      public void RemoveServerFromDefaultServersPSVariables(Func<T, bool> match, SessionState sessionState, PSHost host)
      {
         sessionState.PSVariable.Set(_variableName, GetDefaultServersFromPSVariable(sessionState).Where(s => !match(s)).ToArray());
      }
   }
}
