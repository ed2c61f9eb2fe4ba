// Stands in for the platform's recovery server and the client library that reaches it: a plain in-memory recovery
// server, read from a <recoveryServer> element inside the <server> of the inventory that it is paired with (its
// address, port and certificate, and the user and password of its remote site). The paired server lists it among its
// extensions. It answers at its address and port, presents its certificate to the process's certificate check, and
// logs in the users of its paired server, by their password or by a session they hold there, checking the remote
// site's user and password when they are given.
using System;
using System.Linq;
using System.Net;
using System.Net.Security;
using System.Security.Cryptography.X509Certificates;
using System.Xml.Linq;

namespace EvteTo.Vim
{
   public partial class ServiceContent
   {
      public ManagedObjectReference ExtensionManager { get; set; }
   }

   // The extensions registered with a management server, each with the addresses of its servers.
   public partial class ExtensionManager : ViewBase
   {
      public ExtensionManager(VimClient client, ManagedObjectReference moRef) : base(client, moRef)
      {
      }

      public Extension[] ExtensionList { get; set; }
   }

   public partial class Extension : DynamicData
   {
      public string Key { get; set; }

      public ExtensionServerInfo[] Server { get; set; }
   }

   public partial class ExtensionServerInfo : DynamicData
   {
      public string Url { get; set; }
   }

   public partial class StandInServer
   {
      // The key under which a recovery server registers with its paired server.
      private const string RecoveryExtensionKey = "EvteTo.Recovery";

      private readonly ManagedObjectReference extensionManager = new ManagedObjectReference("ExtensionManager", "ExtensionManager");
      private RecoveryServer[] recoveryServers;

      private void AddRecoveryServers(XElement server)
      {
         recoveryServers = server.Elements("recoveryServer").Select(r => new RecoveryServer(this, r)).ToArray();
         Add(new ExtensionManager(null, extensionManager)
         {
            ExtensionList = recoveryServers.Select(r => new Extension
            {
               Key = RecoveryExtensionKey,
               Server = new[] { new ExtensionServerInfo { Url = $"https://{r.Address}:{r.Port}/dr" } },
            }).ToArray(),
         });
      }

      internal static RecoveryServer FindRecoveryServer(string address, int port) =>
         Servers().Values.SelectMany(server => server.recoveryServers)
            .FirstOrDefault(r => string.Equals(r.Address, address, StringComparison.OrdinalIgnoreCase) && r.Port == port);

      // The user of a session on this server, or null.
      internal string SessionUser(string key) => sessions.Find(key)?.UserName;
   }

   internal class RecoveryServer
   {
      private readonly StandInServer paired;
      private readonly string remoteUser;
      private readonly string remotePassword;

      internal RecoveryServer(StandInServer paired, XElement e)
      {
         this.paired = paired;
         Address = StandInServer.Text(e, "address");
         Port = StandInServer.Int(e, "port").Value;
         Certificate = Convert.FromBase64String(StandInServer.Text(e, "certificate"));
         remoteUser = StandInServer.Text(e, "remoteUser");
         remotePassword = StandInServer.Text(e, "remotePassword");
      }

      internal Sessions Sessions { get; } = new Sessions();

      internal string Address { get; }

      internal int Port { get; }

      // The certificate it presents, DER encoded.
      internal byte[] Certificate { get; }

      // A user of the paired server, named with a password or by a session on that server; a remote user, when given,
      // must be the remote site's, with its password.
      internal UserSession Login(string userName, string password, string pairedSessionKey, string remoteUserName, string remoteUserPassword)
      {
         if (pairedSessionKey != null)
         {
            userName = paired.SessionUser(pairedSessionKey)
               ?? throw new VimFaultException("NotAuthenticated", "The session is not authenticated on the paired server.");
         }
         else
         {
            paired.CheckLogin(userName, password);
         }
         if (remoteUserName != null && (remoteUserName != remoteUser || remoteUserPassword != remotePassword))
         {
            throw new VimFaultException("InvalidLogin", "Cannot log in to the remote site due to an incorrect user name or password.");
         }
         return Sessions.Start(userName);
      }
   }

   // The client of one recovery server. The stand-in answers in one language, whatever locale a login asks for.
   public class RecoveryClient
   {
      private RecoveryServer server;

      // The key of the logged-in session, or null.
      public string SessionSecret { get; private set; }

      public bool IsLoggedIn => server?.Sessions.Find(SessionSecret) != null;

      // Reaches the recovery server at the address and port of the URL (https://address:port/dr). Over https, as with a
      // web request, the certificate it presents goes to the process's certificate callback (ServicePointManager), or
      // else must be trusted by the system; a refused certificate fails the connection.
      public void Connect(string serviceUrl)
      {
         var uri = new Uri(serviceUrl);
         var found = StandInServer.FindRecoveryServer(uri.Host, uri.Port)
            ?? throw new WebException("Unable to connect to the remote server " + serviceUrl, WebExceptionStatus.ConnectFailure);
         if (uri.Scheme == Uri.UriSchemeHttps)
         {
            var certificate = new X509Certificate2(found.Certificate);
            using (var chain = new X509Chain())
            {
               chain.ChainPolicy.RevocationMode = X509RevocationMode.NoCheck;
               var errors = chain.Build(certificate) ? SslPolicyErrors.None : SslPolicyErrors.RemoteCertificateChainErrors;
               var check = ServicePointManager.ServerCertificateValidationCallback;
               if (!(check?.Invoke(uri, certificate, chain, errors) ?? errors == SslPolicyErrors.None))
               {
                  throw new WebException("Could not establish a trust relationship for the secure channel with " + uri.Host + ".",
                     WebExceptionStatus.TrustFailure);
               }
            }
         }
         server = found;
      }

      // Logs in a user of the paired server; the remote user and password may be null.
      public UserSession Login(string userName, string password, string remoteUserName, string remotePassword, string locale) =>
         Start(Connected().Login(userName, password, null, remoteUserName, remotePassword));

      // Logs in with the session that a client holds on the paired server.
      public UserSession LoginBySession(VimClient pairedClient, string remoteUserName, string remotePassword, string locale) =>
         Start(Connected().Login(null, null, pairedClient.SessionSecret, remoteUserName, remotePassword));

      public void Logout()
      {
         server?.Sessions.End(SessionSecret);
         SessionSecret = null;
      }

      private RecoveryServer Connected() => server ?? throw new InvalidOperationException("The client is not connected.");

      private UserSession Start(UserSession session)
      {
         SessionSecret = session.Key;
         return session;
      }
   }
}
