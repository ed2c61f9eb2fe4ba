/*
 * Connects to recovery servers, either at a given address or by finding the servers that
 * registered under a fixed extension key on the management server a client already uses. Each
 * connection builds an SrmClientImpl whose constructor wires a server object and a connectivity
 * service back to that same client. Connect logs in through the connectivity service and only then
 * hands the client to the client manager. The connectivity service sets the client's
 * RecoveryClient and ConnectionId only after the server is reached and login succeeds, and the
 * server object reads its connection state and ids from those two properties.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Security;
using EvteTo.Vim;
using EvteTo.VimAutomation.Sdk.Types.V1.ErrorHandling;
using EvteTo.VimAutomation.ViCore.Cmdlets.Resources;
using EvteTo.VimAutomation.ViCore.Interop.V1;
using EvteTo.VimAutomation.ViCore.Interop.V1.Srm;

namespace EvteTo.VimAutomation.ViCore.Impl.V1.Srm
{
   internal class SrmComponentImpl : SrmComponent
   {
      public SrmServerInterop ConnectSrmServers(string srmServerAddress, int? port, string protocol, string user, SecureString password,
         string locale)
      {
         // Both remote credentials are null here, so Plain passes null on to the remote login.
         return ConnectSrmServers(srmServerAddress, port, protocol, user, password, null, null, locale);
      }

      public SrmServerInterop ConnectSrmServers(string srmServerAddress, int? port, string protocol, string user, SecureString password,
         string remoteUser, SecureString remotePassword, string locale)
      {
         // The default port is 80 only when the protocol equals "http" exactly, since the
         // comparison is case-sensitive; for example "HTTP" with no port gives 443.
         protocol = protocol ?? Uri.UriSchemeHttps;
         var client = new SrmClientImpl(protocol, srmServerAddress, port ?? (protocol == Uri.UriSchemeHttp ? 80 : 443));
         // No management session is passed, so the login always uses user and password.
         return Connect(client, user, password, null, remoteUser, remotePassword, locale);
      }

      public RelatedSrmService GetRelatedSrmService(VIAutomation client)
      {
         return new RelatedSrmServiceImpl(client);
      }

      /// <summary>
      /// If the login throws, AddSrmClient is never reached and the client is not registered.
      /// </summary>
      internal static SrmServerInterop Connect(SrmClientImpl client, string user, SecureString password, VimClient session,
         string remoteUser, SecureString remotePassword, string locale)
      {
         client.Connectivity.Connect(user, password, session, remoteUser, remotePassword, locale);
         return ViCoreServiceFactory.ViCoreService.ClientManager.AddSrmClient(client);
      }
   }

   /// <summary>
   /// The recovery servers that registered with a management server as its extensions.
   /// </summary>
   internal class RelatedSrmServiceImpl : RelatedSrmService
   {
      /// <summary>
      /// Only extensions whose key equals this string exactly are treated as recovery servers.
      /// </summary>
      private const string RecoveryExtensionKey = "EvteTo.Recovery";
      private readonly VIAutomation _client;

      public RelatedSrmServiceImpl(VIAutomation client)
      {
         _client = client;
      }

      public IEnumerable<SrmServerInterop> ConnectSrmServers(int? port, string protocol, string user = null, SecureString password = null,
         string remoteUser = null, SecureString remotePassword = null, string locale = null)
      {
         var vim = _client.VimClient;
         var extensions = (ExtensionManager)vim.GetView(vim.ServiceContent.ExtensionManager, null);
         // Each server URL of each matching extension gives one connection. ToList runs every
         // connection when the method is called, not later on enumeration. A failure stops the
         // remaining connections, but the ones already made stay added. The given protocol
         // overrides the URL scheme, and port otherwise falls back to url.Port, which is the
         // scheme's default when the URL names none. With no user, the management client's own
         // session is used to log in.
         return extensions.ExtensionList.Where(e => e.Key == RecoveryExtensionKey)
            .SelectMany(e => e.Server)
            .Select(server => new Uri(server.Url))
            .Select(url => SrmComponentImpl.Connect(new SrmClientImpl(protocol ?? url.Scheme, url.Host, port ?? url.Port),
               user, password, user == null ? vim : null, remoteUser, remotePassword, locale))
            .ToList();
      }
   }

   internal class SrmClientImpl : SrmClientInterop
   {
      public SrmClientImpl(string protocol, string address, int port)
      {
         Protocol = protocol;
         Address = address;
         Port = port;
         // Both objects keep this client and read its state later, so they see the RecoveryClient
         // and ConnectionId that Connect sets.
         Server = new SrmServerImpl(this);
         Connectivity = new SrmConnectivityServiceImpl(this);
      }

      internal string Protocol { get; }

      internal string Address { get; }

      internal int Port { get; }

      /// <summary>
      /// Stays null until a login succeeds.
      /// </summary>
      internal RecoveryClient RecoveryClient { get; set; }

      internal SrmConnectivityServiceImpl Connectivity { get; }

      public string ConnectionId { get; internal set; }

      public SrmServerInterop Server { get; }

      public SrmConnectivityService ConnectivityService
      {
         get { return Connectivity; }
      }
   }

   internal class SrmConnectivityServiceImpl : SrmConnectivityService
   {
      private readonly SrmClientImpl _client;

      public SrmConnectivityServiceImpl(SrmClientImpl client)
      {
         _client = client;
      }

      /// <summary>
      /// Reaches the server and logs in with the user and password, or else with the session of the
      /// management server's client.
      /// </summary>
      internal void Connect(string user, SecureString password, VimClient session, string remoteUser, SecureString remotePassword,
         string locale)
      {
         var recovery = new RecoveryClient();
         try
         {
            recovery.Connect(string.Format("{0}://{1}:{2}/dr", _client.Protocol, _client.Address, _client.Port));
         }
         catch (WebException e)
         {
            // The error id ends with the WebException status, for example
            // "Core_SrmConnectivityService_Connect_Timeout".
            throw new ViServerConnectionException("Core_SrmConnectivityService_Connect_" + e.Status, e.Message, e);
         }

         UserSession login;
         try
         {
            // A non-null session takes precedence, and user and password are then ignored.
            login = session != null
               ? recovery.LoginBySession(session, remoteUser, Plain(remotePassword), locale)
               : recovery.Login(user, Plain(password), remoteUser, Plain(remotePassword), locale);
         }
         catch (VimFaultException e)
         {
            throw ConnectivityServiceImpl.LoginFailed(e);
         }

         // These are assigned only after login, so a failed attempt leaves IsConnected false.
         _client.RecoveryClient = recovery;
         _client.ConnectionId = ConnectivityServiceImpl.ConnectionIdOf(_client.Address, _client.Port, login.UserName, "SrmServer");
      }

      public void TryVerifyIsConnected()
      {
         if (!_client.Server.IsConnected)
         {
            throw new ViServerConnectionException("Core_SrmConnectivityService_NotConnected",
               string.Format(Strings.Core_SrmConnectivityService_NotConnected, _client.Address));
         }
      }

      public void Disconnect()
      {
         // Does nothing when no connection was ever made. RecoveryClient is not cleared
         // afterwards.
         _client.RecoveryClient?.Logout();
      }

      private static string Plain(SecureString text)
      {
         // NetworkCredential turns the SecureString into a plain string.
         return text == null ? null : new NetworkCredential(string.Empty, text).Password;
      }
   }

   /// <summary>
   /// The server object of a recovery-server client; its Uid is the connection id.
   /// </summary>
   internal class SrmServerImpl : SrmServerInterop
   {
      private readonly SrmClientImpl _client;
      /// <summary>
      /// Counts nested uses of the connection. IsInUse is true while this is above zero.
      /// </summary>
      private int _uses;

      public SrmServerImpl(SrmClientImpl client)
      {
         _client = client;
      }

      public string Name
      {
         get { return _client.Address; }
      }

      public bool IsConnected
      {
         // This is false before any successful Connect, because RecoveryClient is still null.
         get { return _client.RecoveryClient?.IsLoggedIn == true; }
      }

      public string Id
      {
         get { return _client.ConnectionId; }
      }

      public string Uid
      {
         get { return _client.ConnectionId; }
      }

      public bool IsInUse
      {
         get { return _uses > 0; }
      }

      public SrmClientInterop GetClient()
      {
         return _client;
      }

      public void BeginConnectionUse()
      {
         _uses++;
      }

      public void EndConnectionUse(bool force)
      {
         // force resets the count to zero. Otherwise it drops by one and never goes below zero, so
         // an extra End call leaves it at 0.
         _uses = force ? 0 : Math.Max(0, _uses - 1);
      }

      public override string ToString()
      {
         return Name;
      }
   }
}
