using System.Collections.Generic;
using System.Linq;
using EvteTo.VimAutomation.Sdk.Types.V1;
using EvteTo.VimAutomation.ViCore.Interop.V1;
using EvteTo.VimAutomation.ViCore.Types.V1;
using SdkObjectCore = EvteTo.VimAutomation.Sdk.Interop.V1.VIObjectCoreInterop;
using SdkTaskInterop = EvteTo.VimAutomation.Sdk.Interop.V1.Task.TaskInterop;
using TaskInterop = EvteTo.VimAutomation.ViCore.Interop.V1.Task.TaskInterop;

namespace EvteTo.VimAutomation.ViCore.Util10Ps.BaseCmdlet
{
   /// <summary>
   /// The base of the commands that work on management servers: the default connections are the
   /// session's default servers, and the work gets the client of each connection.
   /// </summary>
   public abstract class BaseCmdlet : EvteTo.VimAutomation.Sdk.Util10Ps.BaseCmdlet.BaseCmdlet
   {
      protected abstract List<TaskInterop> DoWork(VIAutomation client, List<VIObjectCoreInterop> moList);

      protected sealed override List<SdkTaskInterop> DoWork(VIConnection connection, List<SdkObjectCore> moList)
      {
         var list = moList?.Cast<VIObjectCoreInterop>().ToList();
         // Objects that came from a connection outside the chosen ones carry their own client.
         var client = (connection as VIServerInterop)?.Client ?? list?.FirstOrDefault()?.Client;
         return DoWork(client, list)?.Cast<SdkTaskInterop>().ToList();
      }

      /// <summary>
      /// The session's default servers; with none the command ends with the not-connected error.
      /// </summary>
      protected override List<VIConnection> TryGetDefaultConnectionList()
      {
         var defaults = SessionStateManager.GetDefaultVISeversFromPSVariable(SessionState);
         if (defaults.Length == 0)
         {
            MessageHelper.ThrowNotConnectedError();
         }
         return defaults.Cast<VIConnection>().ToList();
      }

      /// <summary>
      /// The connections of a Server parameter, or null when it was not given.
      /// </summary>
      protected internal static List<VIConnection> GetConnectionListFromParameter(VIServer[] servers)
      {
         return servers?.Cast<VIConnection>().ToList();
      }
   }
}
