// Stands in for the platform's web-services client library: the certificate the server presents when the client connects.
namespace EvteTo.Vim
{
   public abstract partial class VimClient
   {
      // The thumbprint of the certificate the server presented to Connect, or null when not connected.
      public string ServerCertificateThumbprint => Server?.Thumbprint;
   }
}
