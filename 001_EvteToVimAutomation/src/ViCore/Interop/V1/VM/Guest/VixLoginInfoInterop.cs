using System.Security;

namespace EvteTo.VimAutomation.ViCore.Interop.V1.VM.Guest
{
   /// <summary>
   /// The sign-in of a guest operation: the guest's user and password, the host's when the guest is
   /// reached through its host, and how long to wait for the guest's tools to start.
   /// </summary>
   public class VixLoginInfoInterop
   {
      public string GuestUser { get; set; }

      public SecureString GuestPassword { get; set; }

      public string HostUser { get; set; }

      public SecureString HostPassword { get; set; }

      public int ToolsWaitSecs { get; set; }
   }
}
