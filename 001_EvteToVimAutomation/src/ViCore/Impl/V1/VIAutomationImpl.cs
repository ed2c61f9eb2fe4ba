/*
 * Holds one connection to a server together with the services that work on it. The constructor
 * hands this same instance to every service and to the server object. They all read its address,
 * VimClient, User and ConnectionId, which stay empty until ConnectivityServiceImpl.Connect
 * succeeds. Connect opens the SDK endpoint, checks the certificate, then logs in or takes over a
 * session, and only after that fills in the shared state. VIServerImpl reports the result: the
 * client counts as connected while its session secret is set, and the connection id serves as both
 * Id and Uid.
 */
using System.Net;
using EvteTo.Vim;
using EvteTo.VimAutomation.Sdk.Types.V1;
using EvteTo.VimAutomation.Sdk.Types.V1.ErrorHandling.VimException;
using EvteTo.VimAutomation.ViCore.Cmdlets.Resources;
using EvteTo.VimAutomation.ViCore.Impl.V1.Service;
using EvteTo.VimAutomation.ViCore.Interop.V1;
using EvteTo.VimAutomation.ViCore.Interop.V1.Certificate;
using EvteTo.VimAutomation.ViCore.Interop.V1.EsxCli.Service;
using EvteTo.VimAutomation.ViCore.Interop.V1.Service;

namespace EvteTo.VimAutomation.ViCore.Impl.V1
{
   internal class VIAutomationImpl : VIAutomation
   {
      public VIAutomationImpl(string protocol, string serverName, int port)
      {
         Protocol = protocol;
         ServerName = serverName;
         Port = port;
         // Every service is built here and keeps this instance, so a service created now sees the
         // VimClient only once Connect has set it.
         Server = new VIServerImpl(this);
         ConnectivityService = new ConnectivityServiceImpl(this);
         InventoryService = new InventoryServiceImpl(this);
         StorageService = new StorageServiceImpl(this);
         SystemManagementService = new SystemManagementServiceImpl(this);
         VmService = new VmServiceImpl(this);
         AlarmService = new AlarmServiceImpl(this);
         ComputeResourceService = new ComputeResourceServiceImpl(this);
         VirtualNetworkService = new VirtualNetworkServiceImpl(this);
         MoService = new MoServiceImpl(this);
         VirtualDeviceService = new VirtualDeviceServiceImpl(this);
         ContentLibraryService = new ContentLibraryServiceImpl(this);
         EsxCliService = new EsxCliServiceImpl(this);
      }

      internal string Protocol { get; }

      internal string ServerName { get; }

      internal int Port { get; }

      internal string User { get; set; }

      public string ConnectionId { get; internal set; }

      public VIServerInterop Server { get; }

      public ConnectivityService ConnectivityService { get; }

      public InventoryService InventoryService { get; }

      public StorageService StorageService { get; }

      public SystemManagementService SystemManagementService { get; }

      public VmService VmService { get; }

      public AlarmService AlarmService { get; }

      public ComputeResourceService ComputeResourceService { get; }

      public VirtualNetworkService VirtualNetworkService { get; }

      public MoService MoService { get; }
      public VirtualDeviceService VirtualDeviceService { get; }

      public ContentLibraryService ContentLibraryService { get; }

      public EsxCliService EsxCliService { get; }

      public VimClient VimClient { get; internal set; }
   }

   internal class ConnectivityServiceImpl : ConnectivityService
   {
      private readonly VIAutomationImpl _client;

      public ConnectivityServiceImpl(VIAutomationImpl client)
      {
         _client = client;
      }

      public string ServerAddress
      {
         get { return _client.ServerName; }
      }

      public bool Connect(string user, string password, IServerCertificateValidationManager certificateValidator)
      {
         var vim = new VimClientImpl();
         try
         {
            vim.Connect(string.Format("{0}://{1}:{2}/sdk", _client.Protocol, _client.ServerName, _client.Port));
         }
         catch (WebException e)
         {
            // An unreachable host becomes a connection error that names the server; nothing has
            // been set on the client yet.
            throw new VimException("Core_ConnectivityService_Connect_ServerUnreachable", ErrorCategory.ConnectionError,
               string.Format(Strings.Core_ConnectivityService_Connect_ServerUnreachable, _client.ServerName), innerException: e);
         }

         // The certificate is checked before any credentials are sent.
         if (certificateValidator != null &&
             !certificateValidator.ValidateServerCertificate(_client.ServerName, vim.ServerCertificateThumbprint))
         {
            // A refused certificate closes the opened connection and returns false instead of
            // throwing, which leaves the client unconnected.
            vim.Disconnect();
            return false;
         }

         UserSession session;
         try
         {
            // Without a password the user may be the key of a session to take over.
            session = (password == null ? vim.UseSession(user) : null) ?? vim.Login(user, password);
         }
         catch (VimFaultException e)
         {
            // The connection is closed before the fault becomes the module's error, so a refused
            // login leaves no open session behind.
            vim.Disconnect();
            throw LoginFailed(e);
         }

         // State is set only after a successful login. The user name comes from the session, which
         // for a taken-over session may differ from the user argument.
         _client.VimClient = vim;
         _client.User = session.UserName;
         _client.ConnectionId = ConnectionIdOf(_client.ServerName, _client.Port, session.UserName);
         return true;
      }

      /// <summary>
      /// The distinguished name of a user's connection to a server (of the kind: VIServer or SrmServer).
      /// </summary>
      internal static string ConnectionIdOf(string server, int port, string user, string kind = "VIServer")
      {
         // For user root on server esx1 at port 443, the value root@esx1:443 goes under the kind's
         // name, with no parent.
         return DistinguishedName.AppendRdn(null, kind, user + "@" + server + ":" + port);
      }

      public void TryVerifyIsConnected()
      {
         // This is false until Connect stores a VimClient with a session secret; until then, a
         // terminating error names the server.
         if (!_client.Server.IsConnected)
         {
            throw new VimException("Core_ConnectivityService_TryVerifyIsConnected_NotConnected", ErrorCategory.ConnectionError,
               string.Format(Strings.Core_ConnectivityService_TryVerifyIsConnected_NotConnected, _client.ServerName), VimExceptionSeverity.Terminating);
         }
      }

      /// <summary>
      /// The error of a login that a server (of either kind) refused.
      /// </summary>
      internal static VimException LoginFailed(VimFaultException e)
      {
         // Only an InvalidLogin fault counts as an authentication error, and any other fault is a
         // connection error. The error id ends with the fault name, as in
         // Core_ConnectivityService_Connect_InvalidLogin.
         return new VimException("Core_ConnectivityService_Connect_" + e.FaultName,
            e.FaultName == "InvalidLogin" ? ErrorCategory.AuthenticationError : ErrorCategory.ConnectionError,
            e.Message, innerException: e);
      }
   }

   /// <summary>
   /// The server object of a client; its Uid is the connection id.
   /// </summary>
   internal class VIServerImpl : VIServerInterop
   {
      private readonly VIAutomationImpl _client;

      public VIServerImpl(VIAutomationImpl client)
      {
         _client = client;
      }

      public string Name
      {
         get { return _client.ServerName; }
      }

      public int Port
      {
         get { return _client.Port; }
      }

      public string User
      {
         get { return _client.User; }
      }

      public bool IsConnected
      {
         // With no VimClient, or with one whose session secret is null, the server counts as not
         // connected.
         get { return _client.VimClient?.SessionSecret != null; }
      }

      public string Id
      {
         // Id and Uid are both the connection id, which is null before the first successful
         // Connect.
         get { return _client.ConnectionId; }
      }

      public string Uid
      {
         get { return _client.ConnectionId; }
      }

      // Reached through the inside view only.
      VIAutomation VIObjectCoreInterop.Client
      {
         get { return _client; }
      }

      public override string ToString()
      {
         return Name;
      }
   }
}
