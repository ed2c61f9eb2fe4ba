using System.Globalization;
using System.Text.RegularExpressions;

namespace EvteTo.VimAutomation.ViCore.Types.V1
{
   /// <summary>
   /// A network endpoint by name or address, with an optional protocol ("udp://") as part of Host and
   /// an optional port.
   /// </summary>
   public class NamedIPEndPoint
   {
      // host:port, where the host is a name or IPv4 address, or an IPv6 address in brackets.
      private static readonly Regex WithPort = new Regex(@"^(?<host>(\w+://)?(\[[^\]]*\]|[^:\[\]]+)):(?<port>\d{1,5})$");

      public NamedIPEndPoint(string host, int? port)
      {
         Host = host;
         Port = port;
      }

      public string Host { get; }

      public int? Port { get; }

      /// <summary>
      /// "host" or "host:port".
      /// </summary>
      public static NamedIPEndPoint Parse(string text)
      {
         text = text.Trim();
         var match = WithPort.Match(text);
         return match.Success
            ? new NamedIPEndPoint(match.Groups["host"].Value, int.Parse(match.Groups["port"].Value, CultureInfo.InvariantCulture))
            : new NamedIPEndPoint(text, null);
      }

      public override string ToString()
      {
         return Port == null ? Host : Host + ":" + Port.Value.ToString(CultureInfo.InvariantCulture);
      }
   }
}
