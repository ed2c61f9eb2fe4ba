/*
 * Base for tagging cmdlets. The default connections are the VI servers from the session variable,
 * kept only when SharedParameterHelper.FilterServerList accepts them for ApiType.VirtualCenter
 * with the arguments 5 and 1. ValidateConnectionList throws the tagging-specific not-connected
 * error when neither the Server parameter nor that filtered list yields a connection.
 */
using EvteTo.VimAutomation.ViCore.Util10;
using EvteTo.VimAutomation.ViCore.Util10Ps.BaseCmdlet;
using EvteTo.VimAutomation.Sdk.Types.V1;
using EvteTo.VimAutomation.ViCore.Interop.V1;
using System.Collections.Generic;
using EvteTo.VimAutomation.ViCore.Types.V1;
using EvteTo.VimAutomation.Sdk.Util10;

namespace EvteTo.VimAutomation.ViCore.Cmdlets.Commands.Tagging
{
   public abstract class TaggingBaseCmdlet : BaseCmdlet
   {
      protected override List<VIConnection> TryGetDefaultConnectionList()
      {
         // Stays null when no default variable exists, and is upcast as is.
         List<VIServerInterop> defaultServers = null;
         VIServerInterop[] viServerInterop = SessionStateManager.GetDefaultVIServersFromPSVariable(SessionState);
         if (viServerInterop != null)
         {
            defaultServers = SharedParameterHelper.FilterServerList(viServerInterop,
                  ApiType.VirtualCenter, 5, 1);
         }
         return CommonUtil.UpcastList<VIServerInterop, VIConnection>(defaultServers);
      }

      protected virtual void ValidateConnectionList()
      {
         // The default list is filtered again here and is checked only when the parameter list is
         // empty.
         if (CommonUtil.IsEmpty(ConnectionListFromParameter) &&
            CommonUtil.IsEmpty(TryGetDefaultConnectionList()))
         {
            SharedParameterHelper.ThrowNotConnectedToServerThatSupportsTaggingError();
         }
      }
   }
}
