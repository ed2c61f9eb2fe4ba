// Stands in for the platform's web-services client library: the client that connects, logs in and fetches views.
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Linq;
using System.Net;
using System.Text.RegularExpressions;

namespace EvteTo.Vim
{
   public abstract partial class VimClient
   {
      public string ServiceUrl { get; private set; }

      public ServiceContent ServiceContent { get; private set; }

      // The key of the logged-in session, or null.
      public string SessionSecret { get; private set; }

      internal StandInServer Server { get; private set; }

      // Reaches the server at the address in the URL (https://address/sdk).
      public ServiceContent Connect(string serviceUrl)
      {
         var server = StandInServer.Find(new Uri(serviceUrl).Host);
         if (server == null)
         {
            throw new WebException("Unable to connect to the remote server " + serviceUrl, WebExceptionStatus.ConnectFailure);
         }
         Server = server;
         ServiceUrl = serviceUrl;
         ServiceContent = server.ServiceContent();
         return ServiceContent;
      }

      public UserSession Login(string userName, string password)
      {
         if (Server == null)
         {
            throw new InvalidOperationException("The client is not connected.");
         }
         var session = Server.Login(userName, password);
         SessionSecret = session.Key;
         return session;
      }

      public void Logout()
      {
         LoggedIn().Logout(SessionSecret);
         SessionSecret = null;
      }

      public void Disconnect()
      {
         if (Server != null && SessionSecret != null)
         {
            Server.Logout(SessionSecret);
         }
         Server = null;
         SessionSecret = null;
         ServiceContent = null;
      }

      internal StandInServer LoggedIn()
      {
         if (Server == null || !Server.HasSession(SessionSecret))
         {
            throw new VimFaultException("NotAuthenticated", "The session is not authenticated.");
         }
         return Server;
      }

      // The properties argument names what to fetch (null: every property). The session manager answers without a
      // session.
      public ViewBase GetView(ManagedObjectReference moRef, string[] properties)
      {
         var server = moRef?.Type == nameof(SessionManager) && Server != null ? Server : LoggedIn();
         return Only(server.Fetch(moRef, this), properties);
      }

      // Every entity of the type, or those under the begin entity; a filter maps property paths to regular expressions
      // their values must match.
      public List<EntityViewBase> FindEntityViews(Type viewType, ManagedObjectReference beginEntity, NameValueCollection filter, string[] properties)
      {
         var server = LoggedIn();
         return server.References(viewType, beginEntity)
            .Select(moRef => (EntityViewBase)server.Fetch(moRef, this))
            .Where(view => filter == null || filter.AllKeys.All(path => Regex.IsMatch(Convert.ToString(PropertyAt(view, path)) ?? "", filter[path])))
            .Select(view => Only(view, properties))
            .ToList();
      }

      private static object PropertyAt(object value, string path)
      {
         foreach (var name in path.Split('.'))
         {
            value = value?.GetType().GetProperties().FirstOrDefault(p => p.Name.Equals(name, StringComparison.OrdinalIgnoreCase))?.GetValue(value);
         }
         return value;
      }

      // Returns the task's result once it is done; a failed task throws its fault.
      public object WaitForTask(ManagedObjectReference task)
      {
         var info = ((Task)GetView(task, null)).Info;
         if (info.State == TaskInfoState.error)
         {
            throw new VimFaultException(info.Error.FaultName, info.Error.LocalizedMessage);
         }
         return info.Result;
      }
   }

   public partial class VimClientImpl : VimClient
   {
   }
}
