using System;
using EvteTo.Vim;
using EvteTo.VimAutomation.ViCore.Interop.V1.Certificate;
using EvteTo.VimAutomation.ViCore.Interop.V1.EsxCli.Service;
using EvteTo.VimAutomation.ViCore.Interop.V1.Service;
using EvteTo.VimAutomation.ViCore.Interop.V1.Srm;
using EvteTo.VimAutomation.ViCore.Types.V1;

namespace EvteTo.VimAutomation.ViCore.Interop.V1
{
   /// <summary>
   /// The client of one connection to a management server and the services that work through it.
   /// </summary>
   public interface VIAutomation
   {
      /// <summary>
      /// The distinguished name of the connection, which the Uids of its objects start with.
      /// </summary>
      string ConnectionId { get; }

      VIServerInterop Server { get; }

      ConnectivityService ConnectivityService { get; }

      InventoryService InventoryService { get; }

      StorageService StorageService { get; }

      SystemManagementService SystemManagementService { get; }

      VmService VmService { get; }

      AlarmService AlarmService { get; }

      ComputeResourceService ComputeResourceService { get; }

      VirtualNetworkService VirtualNetworkService { get; }

      MoService MoService { get; }
      VirtualDeviceService VirtualDeviceService { get; }

      ContentLibraryService ContentLibraryService { get; }

      EsxCliService EsxCliService { get; }

      VimClient VimClient { get; }
   }

   public interface ConnectivityService
   {
      /// <summary>
      /// The address of the server, as it was given to connect.
      /// </summary>
      string ServerAddress { get; }

      /// <summary>
      /// Reaches the server, checks the certificate it presents and logs in; false when the
      /// certificate was refused, which the validator has already reported.
      /// </summary>
      bool Connect(string user, string password, IServerCertificateValidationManager certificateValidator);

      /// <summary>
      /// Ends the command with the not-connected error when the client has no session.
      /// </summary>
      void TryVerifyIsConnected();
   }

   /// <summary>
   /// Creates the clients and keeps the open connections of the process.
   /// </summary>
   public interface ClientManager
   {
      /// <summary>
      /// Connects and logs in; null when the server's certificate was refused.
      /// </summary>
      VIServerInterop ConnectViServer(string protocol, string server, int port, string user, string password,
         IServerCertificateValidationManager certificateValidator);

      VIAutomation GetClientByConnectionId(string connectionId);

      /// <summary>
      /// The connection id of the user's connection to the server at host and port, open or not.
      /// </summary>
      string GetClientConnectionId(string host, int port, string user);

      VIServerInterop[] GetConnectedServers();

      /// <summary>
      /// Keeps a logged-in recovery-server client for the PowerShell session and returns the server to
      /// use: the session's connection of the same id when it is open (and the new login ends), else
      /// the client's.
      /// </summary>
      SrmServerInterop AddSrmClient(SrmClientInterop client);

      /// <summary>
      /// The open recovery-server connections of the PowerShell session.
      /// </summary>
      SrmServerInterop[] GetConnectedSrmServers();
   }

   public interface ViCoreService
   {
      ClientManager ClientManager { get; }

      SrmComponent SrmComponent { get; }

      /// <summary>
      /// The client's service of the type (a service interface of VIAutomation).
      /// </summary>
      object GetClientService(VIAutomation client, Type serviceType);

      /// <summary>
      /// The settings of each scope of the flags.
      /// </summary>
      ModuleConfiguration[] GetViToolkitConfiguration(ConfigurationScope scope);

      IServerCertificateValidationManager GetServerCertificateValidationManager(
         Func<BadCertificateAction, IServerCertificateValidationManager, bool> invalidCertificateActionCallback,
         IInvalidCertificateMediator mediator);

      /// <summary>
      /// Stores the given settings (null: unchanged) at each scope of the flags and returns the
      /// settings of those scopes.
      /// </summary>
      ModuleConfiguration[] SetVIToolkitConfiguration(ProxyPolicy? proxyPolicy, DefaultVIServerMode? defaultServerMode,
         bool? participateInCeip, ProxyPolicy? ceipDataTransferProxyPolicy, bool? displayDeprecationWarnings,
         BadCertificateAction? invalidCertificateAction, int? webOperationTimeoutSeconds, string vmConsoleWindowBrowser,
         bool vmConsoleWindowBrowserSpecified, ConfigurationScope scope);
   }
}
