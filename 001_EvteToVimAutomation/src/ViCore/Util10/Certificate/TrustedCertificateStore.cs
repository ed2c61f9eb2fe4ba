/*
 * Records and checks certificate exceptions as host-and-thumbprint entries. Session entries live
 * in a set for each PowerShell session. User and AllUsers entries are appended to a text file in
 * that scope's settings folder. A check looks at the session set, then the user file, then the
 * all-users file, and stops at the first match.
 */
using System.Collections.Generic;
using System.IO;
using System.Linq;
using EvteTo.VimAutomation.ViCore.Types.V1;

namespace EvteTo.VimAutomation.ViCore.Util10.Certificate
{
   /// <summary>
   /// The certificates the user accepted for a host: for the session in memory, for the user and
   /// for all users in a file each (one "host thumbprint" line per exception).
   /// </summary>
   public static class TrustedCertificateStore
   {
      private static readonly SessionScoped<HashSet<string>> SessionExceptions = new SessionScoped<HashSet<string>>();

      public static void AddSessionCertificateException(string host, string certificateThumbprint)
      {
         // Adding the same entry twice leaves the set unchanged.
         SessionExceptions.Value.Add(Entry(host, certificateThumbprint));
      }

      public static void AddUserCertificateException(string host, string certificateThumbprint)
      {
         AddToFile(ConfigurationScope.User, host, certificateThumbprint);
      }

      public static void AddCertificateExceptionForAllUsers(string host, string certificateThumbprint)
      {
         AddToFile(ConfigurationScope.AllUsers, host, certificateThumbprint);
      }

      public static bool IsTrusted(string host, string certificateThumbprint)
      {
         string entry = Entry(host, certificateThumbprint);
         return SessionExceptions.Value.Contains(entry)
            || ReadFile(ConfigurationScope.User).Contains(entry)
            || ReadFile(ConfigurationScope.AllUsers).Contains(entry);
      }

      private static string Entry(string host, string certificateThumbprint)
      {
         // Only the host is lowercased: host "Esx01.Lab" with thumbprint AB12 gives "esx01.lab
         // AB12", and the thumbprint must then match case exactly.
         return host.ToLowerInvariant() + " " + certificateThumbprint;
      }

      private static string FilePath(ConfigurationScope scope)
      {
         return Path.Combine(SettingsManager.Folder(scope), "trusted-certificates.txt");
      }

      private static List<string> ReadFile(ConfigurationScope scope)
      {
         string path = FilePath(scope);
         // A missing file means no exceptions, and the whole file is read again on every check.
         return File.Exists(path) ? File.ReadAllLines(path).ToList() : new List<string>();
      }

      private static void AddToFile(ConfigurationScope scope, string host, string certificateThumbprint)
      {
         // The folder is created first because appending to a file in a missing folder throws, and
         // a repeated entry is appended again as a new line.
         Directory.CreateDirectory(SettingsManager.Folder(scope));
         File.AppendAllLines(FilePath(scope), new[] { Entry(host, certificateThumbprint) });
      }
   }
}
