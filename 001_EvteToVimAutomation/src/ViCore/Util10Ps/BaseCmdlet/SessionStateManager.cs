/*
 * Keeps two session variables in step: a list of default servers and, as the single default, the
 * first entry of that list. Adding and removing both read the list, edit a copy, and then write
 * both variables together in SetDefaultServers. So the single default always matches the first
 * entry of the list.
 */
using System.Collections.Generic;
using System.Linq;
using System.Management.Automation;
using System.Management.Automation.Host;
using EvteTo.VimAutomation.Sdk.Util10Ps.BaseCmdlet;
using EvteTo.VimAutomation.ViCore.Interop.V1;
using EvteTo.VimAutomation.ViCore.Types.V1;
using EvteTo.VimAutomation.ViCore.Util10;

namespace EvteTo.VimAutomation.ViCore.Util10Ps.BaseCmdlet
{
   /// <summary>
   /// The default servers of a session: $global:DefaultVIServers, newest first, and
   /// $global:DefaultVIServer, the newest.
   /// </summary>
   public static class SessionStateManager
   {
      private const string DefaultServersVariable = "global:DefaultVIServers";
      private const string DefaultServerVariable = "global:DefaultVIServer";
      private static readonly PSSessionManager<VIServerInterop> DefaultServers = new PSSessionManager<VIServerInterop>(DefaultServersVariable);

      public static VIServerInterop[] GetDefaultVIServersFromPSVariable(SessionState sessionState)
      {
         return DefaultServers.GetDefaultServersFromPSVariable(sessionState);
      }

      /// <summary>
      /// Puts the servers first; in Single mode the last of them replaces all others.
      /// </summary>
      public static void AddServerToDefaultVIServersPSVariables(List<VIServerInterop> servers, SessionState sessionState, PSHost host)
      {
         // In Single mode the old list is dropped, so only the servers passed in can remain.
         var defaults = SettingsManager.DefaultVIServerMode == DefaultVIServerMode.Single
            ? new List<VIServerInterop>()
            : GetDefaultVIServersFromPSVariable(sessionState).ToList();
         foreach (var server in servers)
         {
            // Removing by Uid before inserting keeps each server in the list once. Inserting each
            // at 0 leaves the last one given first: existing [A] plus servers [B, C] gives [C, B,
            // A].
            defaults.RemoveAll(s => s.Uid == server.Uid);
            defaults.Insert(0, server);
         }
         // Single mode keeps only the newest server, so [C, B] becomes [C].
         if (SettingsManager.DefaultVIServerMode == DefaultVIServerMode.Single && defaults.Count > 1)
         {
            defaults.RemoveRange(1, defaults.Count - 1);
         }
         SetDefaultServers(sessionState, defaults);
      }

      public static void RemoveServerFromDefaultVIServersPSVariable(VIServer server, SessionState sessionState, PSHost host)
      {
         var defaults = GetDefaultVIServersFromPSVariable(sessionState).ToList();
         defaults.RemoveAll(s => s.Uid == server.Uid);
         SetDefaultServers(sessionState, defaults);
      }

      private static void SetDefaultServers(SessionState sessionState, List<VIServerInterop> defaults)
      {
         sessionState.PSVariable.Set(DefaultServersVariable, defaults.ToArray());
         // An empty list sets the single default to null.
         sessionState.PSVariable.Set(DefaultServerVariable, defaults.FirstOrDefault());
      }
   }
}
