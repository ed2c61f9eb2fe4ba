// Stands in for the platform's servers: the sessions logged in to one server.
using System;
using System.Collections.Generic;

namespace EvteTo.Vim
{
   internal class Sessions
   {
      private readonly Dictionary<string, UserSession> open = new Dictionary<string, UserSession>();

      internal UserSession Start(string userName)
      {
         var session = new UserSession { Key = Guid.NewGuid().ToString(), UserName = userName };
         lock (open)
         {
            open[session.Key] = session;
         }
         return session;
      }

      internal void End(string key)
      {
         lock (open)
         {
            open.Remove(key ?? "");
         }
      }

      // The session of the key, or null.
      internal UserSession Find(string key)
      {
         lock (open)
         {
            return key != null && open.TryGetValue(key, out var session) ? session : null;
         }
      }
   }
}
