// Stand-in for the CRM helper library's CandyWrapper sign-in client: no CRM web service is reachable here.
using System;
using System.Collections.Generic;

namespace CandyWrapper
{
    public class CandyWrapper
    {
        private string _url = "";
        private readonly Dictionary<string, string> _sessions = new Dictionary<string, string>();

        // 1 when the URL is an absolute http(s) address and is kept, else 0.
        public int setURL(string url)
        {
            if (!IsWebUrl(url)) return 0;
            _url = url;
            return 1;
        }

        // A new session id, or "05" without a valid URL, or "10" without user name or password.
        public string doLogin(string userName, string password, string version, string application)
        {
            if (!IsWebUrl(_url)) return "05";
            if (string.IsNullOrEmpty(userName) || string.IsNullOrEmpty(password)) return "10";
            var session = Guid.NewGuid().ToString("N");
            _sessions[session] = userName;
            return session;
        }

        // The user signed in with the session, or "" for an unknown session.
        public string doGetUserID(string session)
        {
            string user;
            return session != null && _sessions.TryGetValue(session, out user) ? user : "";
        }

        private static bool IsWebUrl(string url)
        {
            Uri uri;
            return Uri.TryCreate(url, UriKind.Absolute, out uri) && (uri.Scheme == Uri.UriSchemeHttp || uri.Scheme == Uri.UriSchemeHttps);
        }
    }
}
