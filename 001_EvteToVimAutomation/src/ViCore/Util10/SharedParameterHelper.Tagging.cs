using System;
using System.Collections.Generic;
using System.Linq;
using EvteTo.VimAutomation.Sdk.Types.V1.ErrorHandling.VimException;
using EvteTo.VimAutomation.ViCore.Cmdlets.Resources;
using EvteTo.VimAutomation.ViCore.Interop.V1;

namespace EvteTo.VimAutomation.ViCore.Util10
{
   /// <summary>
   /// Checks of the cmdlets' parameters: the servers that offer tagging, and objects that must come
   /// from the connection they are used on.
   /// </summary>
   public static partial class SharedParameterHelper
   {
      /// <summary>
      /// The servers of the kind whose version is the given one or later.
      /// </summary>
      public static List<VIServerInterop> FilterServerList(IEnumerable<VIServerInterop> servers, ApiType apiType, int major, int minor)
      {
         return servers.Where(server => IsServerOf(server.Client, apiType, major, minor)).ToList();
      }

      /// <summary>
      /// Tagging is offered by management servers of version 5.1 or later.
      /// </summary>
      public static bool SupportsTagging(VIAutomation client)
      {
         return IsServerOf(client, ApiType.VirtualCenter, 5, 1);
      }

      public static void TryValidateServerSupportsTagging(VIAutomation client)
      {
         if (!SupportsTagging(client))
         {
            throw new VimException("Core_SharedParameterHelper_TryValidateServerSupportsTagging_NotSupported", ErrorCategory.InvalidOperation,
               string.Format(Strings.Core_SharedParameterHelper_TryValidateServerSupportsTagging_NotSupported, client.Server.Name),
               VimExceptionSeverity.Terminating, client.Server);
         }
      }

      public static void ThrowNotConnectedToServerThatSupportsTaggingError()
      {
         throw new VimException("Core_SharedParameterHelper_NotConnectedToServerThatSupportsTagging", ErrorCategory.ConnectionError,
            Strings.Core_SharedParameterHelper_NotConnectedToServerThatSupportsTagging, VimExceptionSeverity.Terminating);
      }

      /// <summary>
      /// The object must come from the connection of the client.
      /// </summary>
      public static void AssertSameClient(VIObjectCoreInterop obj, VIAutomation client)
      {
         if (obj.Client.ConnectionId != client.ConnectionId)
         {
            throw ExceptionHelper.NewInvalidArgument("Core_SharedParameterHelper_AssertSameClient_OtherServer", null, obj, client.Server.Name);
         }
      }

      private static bool IsServerOf(VIAutomation client, ApiType apiType, int major, int minor)
      {
         var about = client?.VimClient?.ServiceContent?.About;
         return about?.ApiType == apiType.ToString() && Version.TryParse(about.Version, out var version) && version >= new Version(major, minor);
      }
   }
}
