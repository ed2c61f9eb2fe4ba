using System.Management.Automation;
using System.Management.Automation.Host;
using System.Security;
using EvteTo.VimAutomation.ViCore.Cmdlets.Resources;
using EvteTo.VimAutomation.ViCore.Interop.V1;
using EvteTo.VimAutomation.ViCore.Util10;

namespace EvteTo.VimAutomation.ViCore.Util10Ps
{
   /// <summary>
   /// Checks of parameter values that several commands share and that may ask the user through the
   /// host.
   /// </summary>
   public static partial class SharedParameterHelper
   {
      /// <summary>
      /// A credential stands for the user and password of the target ("host", "guest"); giving both
      /// is an error.
      /// </summary>
      public static void MergeCredential(PSCredential credential, ref string user, ref SecureString password, string target)
      {
         if (credential == null)
         {
            return;
         }
         if (user != null || password != null)
         {
            throw ExceptionHelper.NewInvalidArgument("Core_SharedParameterHelper_MergeCredential_CredentialAndUser", target, target);
         }
         user = credential.UserName;
         password = credential.Password;
      }

      /// <summary>
      /// Merges the credential; a password still missing is asked for when prompt is set.
      /// </summary>
      public static void TryValidateCredential(PSCredential credential, ref string user, ref SecureString password, string target,
         bool prompt, PSHostUserInterface ui)
      {
         MergeCredential(credential, ref user, ref password, target);
         if (prompt && password == null)
         {
            var given = ui.PromptForCredential(string.Format(Strings.Core_SharedParameterHelper_PromptForCredential, target), null, user, target)
               ?? throw ExceptionHelper.NewInvalidArgument("Core_SharedParameterHelper_TryValidateCredential_NoCredential", target, target);
            user = given.UserName;
            password = given.Password;
         }
      }

      /// <summary>
      /// Asks for the guest's user and password when one is missing, naming the VM (or else the
      /// client's server).
      /// </summary>
      public static void TryValidateGuestCredentials(VIAutomation client, string vmName, ref string user, ref SecureString password,
         PSHostUserInterface ui)
      {
         TryValidateCredential(null, ref user, ref password, vmName ?? client.Server.Name, user == null || password == null, ui);
      }

      /// <summary>
      /// The file system path of a path that may be relative to the session's current location.
      /// </summary>
      public static string GetAbsoluteFilePath(PathIntrinsics sessionPath, string filePath)
      {
         return sessionPath.GetUnresolvedProviderPathFromPSPath(filePath);
      }
   }
}
