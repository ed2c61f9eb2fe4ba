/*
 * Disconnects one SRM server after confirmation. ConfirmImpact is High, so ShouldProcess normally
 * asks. BeforeDoWork picks the target and records two decisions in fields, and DoWork acts on
 * them. The target is the first given server or the only default one. After confirmation its use
 * is ended (forced with Force). The connection is closed only when it is then no longer in use,
 * and the server leaves the global default variable even if closing throws.
 */
using System.Collections.Generic;
using System.Management.Automation;
using System.Net.Security;
using EvteTo.VimAutomation.ViCore.Types.V1;
using EvteTo.VimAutomation.Sdk.Util10Ps.BaseCmdlet;
using EvteTo.VimAutomation.ViCore.Util10Ps.Certificate;
using EvteTo.VimAutomation.Sdk.Util10;
using EvteTo.VimAutomation.Sdk.Types.V1;
using EvteTo.VimAutomation.Sdk.Types.V1.ErrorHandling;
using EvteTo.VimAutomation.Sdk.Util10.ErrorHandling;
using EvteTo.VimAutomation.Sdk.Types.V1.ErrorHandling.VimException;
using EvteTo.VimAutomation.ViCore.Types;
using EvteTo.VimAutomation.Sdk.Interop.V1;
using EvteTo.VimAutomation.Sdk.Interop.V1.Task;
using EvteTo.VimAutomation.ViCore.Interop.V1.Srm;
using EvteTo.VimAutomation.ViCore.Types.V1.Srm;
using ErrorCategory = EvteTo.VimAutomation.Sdk.Types.V1.ErrorHandling.VimException.ErrorCategory;

namespace EvteTo.VimAutomation.ViCore.Cmdlets.Commands.Srm
{
   using Resources = EvteTo.VimAutomation.ViCore.Cmdlets.Resources.Strings;

   [Cmdlet(VerbsCommunications.Disconnect, "SrmServer", SupportsShouldProcess = true, ConfirmImpact = ConfirmImpact.High)]
   [OutputType(typeof(void))]
   public class DisconnectSrmServer : BaseSrmCmdlet
   {
      /// <summary>
      /// Both flags are reset at the start of every BeforeDoWork and read by the DoWork that
      /// follows.
      /// </summary>
      private bool _shouldProceed;
      private bool _isInUse;

      #region Parameters

      [Parameter(ValueFromPipeline = true, Position = 0)]
      [ValidateNotNullOrEmpty]
      [ObnArgumentTransformation(new[] { typeof(SrmServer) }, Critical = true)]
      public SrmServer[] Server { get; set; }

      [Parameter]
      [ValidateNotNullOrEmpty]
      public SwitchParameter Force { get; set; }

      #endregion
      #region Overridden methods

      protected override void GetMoListFromCmdletParameter(out IList<VIObjectCoreInterop> moList, out string parameterName, out bool isScalarCmdlet)
      {
         // Not scalar, so an array of servers can be bound.
         moList = MoHelper.ConvertToVersion<VIObjectCoreInterop>(Server);
         parameterName = "Server";
         isScalarCmdlet = false;
      }

      protected override void BeforeDoWork(VIConnection connection, List<VIObjectCoreInterop> moList)
      {
         _isInUse = false;
         _shouldProceed = false;
         // A ViServerConnectionException is swallowed while both flags are still false, so the
         // following DoWork does nothing.
         try
         {
            SrmServerInterop server;
            if (moList == null)
            {
               // BaseSrmCmdlet throws a not-connected error when there are no defaults, so index 0
               // below exists. More than one default is ambiguous and ends the pipeline.
               var defaultServers = TryGetDefaultConnectionList();
               if (defaultServers.Count > 1)
               {
                  var exception = new VimException("Core_DisconnecSrmtServer_ServerNotSpecified", ErrorCategory.InvalidOperation,
                     Resources.Core_DisconnecSrmtServer_ServerNotSpecified);
                  throw ExceptionHelper.MakeDistributedTerminatingError(exception);
               }
               server = MoHelper.ConvertToVersion<SrmServerInterop>(defaultServers[0]);
            }
            else
            {
               // Only the first server of the list is confirmed and released.
               server = CommonUtil.FirstOrDefault(MoHelper.ConvertToVersion<SrmServerInterop>(moList));
            }

            string confirmTargetName = string.Format(Resources.DisconnectSrmServer_BeforeDoWork_TargetName, server.Name);
            string confirmOperationName = Resources.DisconnectSrmServer_BeforeDoWork_Operation;
            _shouldProceed = ShouldProcess(confirmTargetName, confirmOperationName);

            if (_shouldProceed)
            {
               // Force.IsPresent is passed on; the IsInUse value read afterwards decides whether
               // DoWork disconnects.
               server.EndConnectionUse(Force.IsPresent);
               _isInUse = server.IsInUse;
            }
         }
         catch (ViServerConnectionException)
         {
         }
      }

      protected override List<TaskInterop> DoWork(SrmClientInterop client, List<VIObjectCoreInterop> moList)
      {
         if (_shouldProceed && !_isInUse)
         {
            try
            {
               client.ConnectivityService.Disconnect();
            }
            finally
            {
               // Inside finally, so the entry whose Id equals client.ConnectionId is removed even
               // when Disconnect throws.
               SessionManager.RemoveServerFromDefaultServersPSVariables(srm => srm.Id == client.ConnectionId, SessionState, Host);
            }
         }
         return null;
      }
      #endregion
   }
}
