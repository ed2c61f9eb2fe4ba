using System.Collections.Generic;
using System.Linq;
using EvteTo.VimAutomation.ViCore.Interop.V1;
using EvteTo.VimAutomation.ViCore.Interop.V1.Certificate;

namespace EvteTo.VimAutomation.ViCore.Impl.V1
{
   internal class ClientManagerImpl : ClientManager
   {
      private readonly List<VIAutomation> _clients = new List<VIAutomation>();

      public VIServerInterop ConnectViServer(string protocol, string server, int port, string user, string password,
         IServerCertificateValidationManager certificateValidator)
      {
         var client = new VIAutomationImpl(protocol, server, port);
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

      public VIServerInterop[] GetConnectedServers()
      {
         lock (_clients)
         {
            return _clients.Select(c => c.Server).Where(s => s.IsConnected).ToArray();
         }
      }
   }
}
