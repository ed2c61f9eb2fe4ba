using System;
using System.Linq;
using EvteTo.VimAutomation.Sdk.Types.V1.ErrorHandling.VimException;
using EvteTo.VimAutomation.ViCore.Interop.V1.Inventory;
using EvteTo.VimAutomation.ViCore.Types.V1.ErrorHandling;
using EvteTo.VimAutomation.ViCore.Types.V1.Host;
using ErrorCategory = EvteTo.VimAutomation.Sdk.Types.V1.ErrorHandling.VimException.ErrorCategory;

namespace EvteTo.VimAutomation.ViCore.Util10
{
   /// <summary>
   /// How an NFS datastore authenticates to its server: NOT_SET leaves it to the system's default.
   /// </summary>
   public enum AuthenticationMethod
   {
      NOT_SET,
      KERBEROS,
   }

   /// <summary>
   /// Checks of the host cmdlets' parameters: what the host supports, its state, and settings that go together.
   /// </summary>
   public static partial class SharedParameterHelper
   {
      private static readonly Version Nfs41 = new Version(4, 1);

      /// <summary>
      /// The host creates datastores of the file system ("NFS" or "VMFS") in that version; null is a version that
      /// could not be read.
      /// </summary>
      public static void AssertFileSystemVersionIsSupportedByHost(Version fileSystemVersion, VMHostInterop vmHost, string fileSystem)
      {
         if (fileSystemVersion == null)
         {
            throw ExceptionHelper.NewInvalidArgument("Core_SharedParameterHelper_AssertFileSystemVersionIsSupportedByHost_InvalidVersion",
               "FileSystemVersion", fileSystem);
         }
         var supported = vmHost.Client.StorageService.GetSupportedFileSystemVersions(vmHost, fileSystem);
         if (!supported.Contains(fileSystemVersion))
         {
            throw ExceptionHelper.NewInvalidArgument("Core_SharedParameterHelper_AssertFileSystemVersionIsSupportedByHost_NotSupported",
               "FileSystemVersion", fileSystem, fileSystemVersion, vmHost.Name, string.Join(", ", supported.AsEnumerable()));
         }
      }

      public static void AssertBlockSizeIsSupportedByHost(int blockSizeMB, VMHostInterop vmHost)
      {
         var supported = vmHost.Client.StorageService.GetSupportedVmfsBlockSizesMB(vmHost);
         if (!supported.Contains(blockSizeMB))
         {
            throw ExceptionHelper.NewInvalidArgument("Core_SharedParameterHelper_AssertBlockSizeIsSupportedByHost_NotSupported",
               "BlockSizeMB", blockSizeMB, vmHost.Name, string.Join(", ", supported));
         }
      }

      /// <summary>
      /// Kerberos needs NFS 4.1 (a version that is not given is NFS 3).
      /// </summary>
      public static void AssertAuthenticationMethodIsSupportedByFileSystem(Version fileSystemVersion, AuthenticationMethod authenticationMethod)
      {
         if (authenticationMethod == AuthenticationMethod.KERBEROS && fileSystemVersion != Nfs41)
         {
            throw ExceptionHelper.NewInvalidArgument("Core_SharedParameterHelper_AssertAuthenticationMethodIsSupportedByFileSystem_NeedsNfs41",
               "Kerberos");
         }
      }

      /// <summary>
      /// More than one NFS server address needs NFS 4.1.
      /// </summary>
      public static void AssertRemoteHostForNfsFileSystem(Version fileSystemVersion, string[] remoteHosts)
      {
         if (remoteHosts.Length > 1 && fileSystemVersion != Nfs41)
         {
            throw ExceptionHelper.NewInvalidArgument("Core_SharedParameterHelper_AssertRemoteHostForNfsFileSystem_NeedsNfs41",
               "NfsHost");
         }
      }

      public static void VerifyVmHostState(VMHostInterop vmHost, params VMHostState[] states)
      {
         if (!states.Contains(vmHost.State))
         {
            throw new VimException("Core_SharedParameterHelper_VerifyVmHostState_InvalidState", ErrorCategory.InvalidOperation,
               string.Format(EvteTo.VimAutomation.ViCore.Cmdlets.Resources.Strings.Core_SharedParameterHelper_VerifyVmHostState_InvalidState, vmHost.Name, vmHost.State,
                  string.Join(", ", states)), targetObject: vmHost);
         }
      }

      /// <summary>
      /// At least one setting is given (null: not given).
      /// </summary>
      public static void ValidateSetSwitchSecurityPolicy(bool? allowPromiscuous, bool? forgedTransmits, bool? macChanges)
      {
         if (allowPromiscuous == null && forgedTransmits == null && macChanges == null)
         {
            throw ExceptionHelper.NewInvalidArgument("Core_SharedParameterHelper_ValidateSetSecurityPolicy_NothingToSet", null);
         }
      }

      /// <summary>
      /// At least one setting is given, and none is given together with its Inherited flag set.
      /// </summary>
      public static void ValidateSetPortGroupSecurityPolicy(bool? allowPromiscuous, bool? forgedTransmits, bool? macChanges,
         bool? allowPromiscuousInherited, bool? forgedTransmitsInherited, bool? macChangesInherited)
      {
         if (allowPromiscuousInherited == null && forgedTransmitsInherited == null && macChangesInherited == null)
         {
            ValidateSetSwitchSecurityPolicy(allowPromiscuous, forgedTransmits, macChanges);
         }
         var settings = new[]
         {
            Tuple.Create("AllowPromiscuous", allowPromiscuous, allowPromiscuousInherited),
            Tuple.Create("ForgedTransmits", forgedTransmits, forgedTransmitsInherited),
            Tuple.Create("MacChanges", macChanges, macChangesInherited),
         };
         var contradiction = settings.FirstOrDefault(setting => setting.Item2 != null && setting.Item3 == true);
         if (contradiction != null)
         {
            throw ExceptionHelper.NewInvalidArgument("Core_SharedParameterHelper_ValidateSetPortGroupSecurityPolicy_SettingAndInherited",
               contradiction.Item1 + "Inherited", contradiction.Item1);
         }
      }
   }
}
