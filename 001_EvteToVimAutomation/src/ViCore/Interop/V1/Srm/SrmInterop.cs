using System.Collections.Generic;
using System.Security;
using EvteTo.VimAutomation.ViCore.Types.V1.Srm;

namespace EvteTo.VimAutomation.ViCore.Interop.V1.Srm
{
   public interface SrmServerInterop : SrmServer, EvteTo.VimAutomation.Sdk.Interop.V1.VIObjectCoreInterop
   {
      SrmClientInterop GetClient();

      /// <summary>
      /// One more user of the connection (each Connect-SrmServer that writes it).
      /// </summary>
      void BeginConnectionUse();

      /// <summary>
      /// One user less, or none when forced.
      /// </summary>
      void EndConnectionUse(bool force);

      bool IsInUse { get; }
   }

   /// <summary>
   /// The client of one connection to a recovery server.
   /// </summary>
   public interface SrmClientInterop
   {
      /// <summary>
      /// The distinguished name of the connection, which is the Uid of its server object.
      /// </summary>
      string ConnectionId { get; }

      SrmServerInterop Server { get; }

      SrmConnectivityService ConnectivityService { get; }
   }

   public interface SrmConnectivityService
   {
      /// <summary>
      /// Throws a ViServerConnectionException when the connection is closed.
      /// </summary>
      void TryVerifyIsConnected();

      /// <summary>
      /// Logs out of the recovery server.
      /// </summary>
      void Disconnect();
   }

   /// <summary>
   /// Connects to recovery servers: by address, or those paired with a management server
   /// (GetRelatedSrmService). The certificate a server presents goes to the process's certificate
   /// callback (ServicePointManager); a refused one fails the connection.
   /// </summary>
   public interface SrmComponent
   {
      SrmServerInterop ConnectSrmServers(string srmServerAddress, int? port, string protocol, string user, SecureString password,
         string locale);

      SrmServerInterop ConnectSrmServers(string srmServerAddress, int? port, string protocol, string user, SecureString password,
         string remoteUser, SecureString remotePassword, string locale);

      RelatedSrmService GetRelatedSrmService(VIAutomation client);
   }

   /// <summary>
   /// The recovery servers paired with the management server of one client.
   /// </summary>
   public interface RelatedSrmService
   {
      /// <summary>
      /// Connects to each; without a user and password the session of the management server's client
      /// logs in. The port and protocol are those the server registered unless given.
      /// </summary>
      IEnumerable<SrmServerInterop> ConnectSrmServers(int? port, string protocol, string user = null, SecureString password = null,
         string remoteUser = null, SecureString remotePassword = null, string locale = null);
   }
}
