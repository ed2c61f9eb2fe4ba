/*
 * Keeps the clients of the session's server connections and hands them out by connection id.
 * ConnectViServer logs a new client in and, only when that succeeds, puts it into a shared list in
 * place of any client with the same connection id. Lookups and the list of connected servers read
 * that same list under the same lock. SRM clients go into a separate list taken from
 * SessionScoped, where a new client gives way to a still-connected one with the same id.
 */
using System.Collections.Generic;
using System.Linq;
using EvteTo.VimAutomation.ViCore.Interop.V1;
using EvteTo.VimAutomation.ViCore.Interop.V1.Certificate;
using EvteTo.VimAutomation.ViCore.Interop.V1.Srm;
using EvteTo.VimAutomation.ViCore.Util10;

namespace EvteTo.VimAutomation.ViCore.Impl.V1
{
   internal class ClientManagerImpl : ClientManager
   {
      /// <summary>
      /// Shared by all callers; every read and write below takes a lock on this list.
      /// </summary>
      private readonly List<VIAutomation> _clients = new List<VIAutomation>();
      /// <summary>
      /// Each access locks the list that Value returns, not this holder.
      /// </summary>
      private readonly SessionScoped<List<SrmClientInterop>> _srmClients = new SessionScoped<List<SrmClientInterop>>();

      public VIServerInterop ConnectViServer(string protocol, string server, int port, string user, string password,
         IServerCertificateValidationManager certificateValidator)
      {
         var client = new VIAutomationImpl(protocol, server, port);
         // A failed login returns null and leaves the list as it was.
         if (!client.ConnectivityService.Connect(user, password, certificateValidator))
         {
            return null;
         }

         lock (_clients)
         {
            // A new login with the same user to the same server replaces the older client.
            _clients.RemoveAll(c => c.ConnectionId == client.ConnectionId);
            _clients.Add(client);
         }
         return client.Server;
      }

      public VIAutomation GetClientByConnectionId(string connectionId)
      {
         lock (_clients)
         {
            return _clients.FirstOrDefault(c => c.ConnectionId == connectionId);
         }
      }

      public string GetClientConnectionId(string host, int port, string user)
      {
         return ConnectivityServiceImpl.ConnectionIdOf(host, port, user);
      }

      public VIServerInterop[] GetConnectedServers()
      {
         lock (_clients)
         {
            // Clients whose server has since disconnected stay in the list but are left out here.
            return _clients.Select(c => c.Server).Where(s => s.IsConnected).ToArray();
         }
      }

      public SrmServerInterop AddSrmClient(SrmClientInterop client)
      {
         var clients = _srmClients.Value;
         lock (clients)
         {
            // A still-connected client with the same id wins: the new one is logged out and the
            // open one's server is returned, so a second connect reuses the first session.
            var open = clients.FirstOrDefault(c => c.ConnectionId == client.ConnectionId && c.Server.IsConnected);
            if (open != null)
            {
               client.ConnectivityService.Disconnect();
               return open.Server;
            }
            // Any clients with the same id reaching this point are no longer connected and are
            // dropped before the new one is added.
            clients.RemoveAll(c => c.ConnectionId == client.ConnectionId);
            clients.Add(client);
            return client.Server;
         }
      }

      public SrmServerInterop[] GetConnectedSrmServers()
      {
         var clients = _srmClients.Value;
         lock (clients)
         {
            return clients.Select(c => c.Server).Where(s => s.IsConnected).ToArray();
         }
      }
   }
}
