/*
 * Turns views already fetched from the server back into inventory objects, or takes managed object
 * references, and hands them to a worker built for each connection. For each view,
 * GetMoListFromCmdletParameter finds the matching connection through GetClientByVIView. A per-call
 * dictionary caches one connection id per view client; that id comes from the session's user name
 * and the service URL's host and port. If no client is registered for the id, CreateClientFromView
 * opens one with the view client's session key. Each resolved view becomes a uid wrapper, and a
 * failure on one view is reported while the loop goes on. CreateWorker then passes these wrappers,
 * together with MORef, to GetVIObjectByVIViewCommandWorker.
 */
#region Using directives

using System.Collections.Generic;
using System;
using System.Linq;
using System.Management.Automation;
using EvteTo.Vim;
using EvteTo.VimAutomation.Sdk.Interop.V1;
using EvteTo.VimAutomation.Sdk.Types.V1;
using EvteTo.VimAutomation.Sdk.Types.V1.ErrorHandling.VimException;
using EvteTo.VimAutomation.Sdk.Util10;
using EvteTo.VimAutomation.Sdk.Util10.ErrorHandling;
using EvteTo.VimAutomation.Sdk.Util10Ps.BaseCmdlet;
using EvteTo.VimAutomation.ViCore.Interop.V1;
using EvteTo.VimAutomation.ViCore.Types.V1;
using EvteTo.VimAutomation.ViCore.Util10;
using EvteTo.VimAutomation.ViCore.Util10Ps.BaseCmdlet;

using VIObjectCoreInterop = EvteTo.VimAutomation.Sdk.Interop.V1.VIObjectCoreInterop;
using CoreVIObjectCoreInterop = EvteTo.VimAutomation.ViCore.Interop.V1.VIObjectCoreInterop;
using SdkCmdletWorker = EvteTo.VimAutomation.Sdk.Util10Ps.BaseCmdlet.CmdletWorker;
using ErrorCategory = EvteTo.VimAutomation.Sdk.Types.V1.ErrorHandling.VimException.ErrorCategory;
using BaseCmdlet = EvteTo.VimAutomation.ViCore.Util10Ps.BaseCmdlet.BaseCmdlet;
using ExceptionHelper = EvteTo.VimAutomation.Sdk.Util10.ErrorHandling.ExceptionHelper;

#endregion Using directives

namespace EvteTo.VimAutomation.ViCore.Cmdlets.Commands.DotNetInterop
{
   [Cmdlet(VerbsCommon.Get, "VIObjectByVIView",
        DefaultParameterSetName = ParameterSet.GET_BY_VIVIEW_PARAM_SET)]
   [OutputType(new[] { typeof(VIObject) })]
   public class GetVIObjectByVIViewCommand : BaseCmdlet, ParallelConnectionExecutor
   {
      #region Constants

      // Two parameter sets. VIView is the default set, and only the MoRef set accepts Server.
      private static class ParameterSet
      {
         internal const string GET_BY_MOREF_PARAM_SET = "GetByMoRef";
         internal const string GET_BY_VIVIEW_PARAM_SET = "GetByVIVIew";
      }

      #endregion Constants

      #region Parameters

      [Parameter(ParameterSetName = ParameterSet.GET_BY_MOREF_PARAM_SET)]
      [ObnArgumentTransformationAttribute(typeof(VIServer), Critical = true)]
      public VIServer[] Server { get; set; }

      // Built only from Server, which can be bound only in the MoRef parameter set.
      public override List<VIConnection> ConnectionListFromParameter
      {
         get
         {
            return GetConnectionListFromParameter(this.Server);
         }
      }

      [MoRefTransformation]
      [ValidateNotNullOrEmpty]
      [Parameter(Position = 0, Mandatory = true, ValueFromPipeline = true, ParameterSetName = ParameterSet.GET_BY_MOREF_PARAM_SET)]
      public ManagedObjectReference[] MORef { get; set; }

      [ValidateNotNullOrEmpty]
      [Parameter(Position = 0, Mandatory = true, ValueFromPipeline = true, ParameterSetName = ParameterSet.GET_BY_VIVIEW_PARAM_SET)]
      public ViewBase[] VIView { get; set; }

      #endregion Parameters

      #region Implementation

      protected override Type[] AffectedObjectTypes
      {
         get
         {
            return null;
         }
      }

      // Only VIView is read here. MORef is not turned into input objects; it reaches the worker
      // directly through CreateWorker.
      protected override void GetMoListFromCmdletParameter(
          out IList<VIObjectCoreInterop> moList, out string parameterName, out bool isServerParameterObnOnly)
      {
         var inputSet = new List<CoreVIObjectCoreInterop>();
         parameterName = "";

         if (VIView != null)
         {
            parameterName = "VIView";
            // Cache of connection ids keyed by the view's VimClient, kept only for this call.
            // Views from the same client hit the server for session data once.
            var connectionIdList = new Dictionary<VimClient, string>();

            foreach (var view in VIView)
            {
               try
               {
                  // A null client means no connection id could be found, so the view is skipped
                  // without an error.
                  var client = GetClientByVIView(view, connectionIdList);
                  if (client != null)
                  {
                     // The id is the reference type and value joined by a dash. For example, Type
                     // "VirtualMachine" and Value "vm-42" give "VirtualMachine-vm-42", which is
                     // then appended as an RDN under the connection id.
                     string id = view.MoRef.Type + "-" + view.MoRef.Value;
                     string uid = DistinguishedName.AppendRdn(client.ConnectionId, "xxx", id);

                     inputSet.Add(new DispatchableUidWrapper(uid));
                  }
               }
               catch (VimException e)
               {
                  // The exceptions built in GetClientByVIView and its helpers are VimExceptions,
                  // so they land here. The error is processed and the remaining views are still
                  // handled.
                  CoreServiceFactory.CoreService.ErrorService.ProcessError(e);
               }
            }
         }

         // An empty input is reported as null rather than as an empty array.
         if (inputSet.Count == 0)
         {
            moList = null;
         }
         else
         {
            moList = inputSet.ToArray();
         }

         isServerParameterObnOnly = false;
      }

      protected override List<EvteTo.VimAutomation.ViCore.Interop.V1.Task.TaskInterop> DoWork(VIAutomation client,
          List<CoreVIObjectCoreInterop> moList)
      {
         throw new NotImplementedException("The cmdlet logic is implemented in GetVIObjectByVIViewCommandWorker class");
      }

      private VIAutomation GetClientByVIView(ViewBase view,
          IDictionary<VimClient, string> viewConnectionIdList)
      {
         VIAutomation client = null;

         // Distributed client side examination of connections
         string viewConnectionId = null;
         // Host and port come from the view client's service URL; the scheme is used only if a new
         // connection must be opened.
         var serverUri = new Uri(view.Client.ServiceUrl);
         // A cache hit skips the session lookup. A client whose id was never found is not cached
         // and is looked up again for the next view.
         if (viewConnectionIdList.ContainsKey(view.Client))
         {
            viewConnectionId = viewConnectionIdList[view.Client];
         }
         else
         {
            // Throws when the session has no current user session, so a null here does not reach
            // the cache.
            UserSession userSession = GetUserSessionByVIView(view);
            if (userSession != null)
            {
               viewConnectionId = ViCoreServiceFactory.ViCoreService.ClientManager.GetClientConnectionId(serverUri.Host,
                   serverUri.Port, userSession.UserName);

               viewConnectionIdList.Add(view.Client, viewConnectionId);
            }
         }

         // Without a connection id the method returns null.
         if (!string.IsNullOrEmpty(viewConnectionId))
         {
            client = ViCoreServiceFactory.ViCoreService.ClientManager.GetClientByConnectionId(viewConnectionId);

            // An id can exist without a live client; a connection is then created from the view's
            // own session.
            if (client == null)
            {
               client = CreateClientFromView(view, serverUri);
            }
         }

         return client;
      }

      private VIAutomation CreateClientFromView(ViewBase view, Uri serverUri)
      {
         string soapSessionKey = view.Client.SessionSecret;

         // With no session key there is no way to reuse the session, so this throws a client-side
         // error naming the view's reference.
         if (string.IsNullOrEmpty(soapSessionKey))
         {
            throw ExceptionHelper.CreateClientSideException(
                                 "Core_GetViObjectByViView_GetSoapSessionKey_NoSession",
                                 ErrorCategory.OperationTimeout,
                                 null,                                   // TargetObject
                                 null,                                   // InternalException
                                 typeof(ViError),                        // ExceptionClass
                                 ResourceHelper.ResourceService,         // resource service
                                 null,
                                 view.MoRef.ToString() // Error message params
                                 );
         }

         // Reuses the existing session by its key rather than logging in with credentials; both
         // credential arguments are null.
         VIServerInterop viServer = ViCoreServiceFactory.ViCoreService.ClientManager.ConnectViServer(serverUri.Scheme, serverUri.Host, serverUri.Port, soapSessionKey,
            null, null);
         // Registers the new server in the session's default VIServers variables before the client
         // is looked up by the new server's id.
         SessionStateManager.AddServerToDefaultVIServersPSVariables(new List<VIServerInterop> { viServer },
            this.SessionState, this.Host);

         return ViCoreServiceFactory.ViCoreService.ClientManager.GetClientByConnectionId(viServer.Id);
      }

      private UserSession GetUserSessionByVIView(ViewBase view)
      {
         // Fetches only the CurrentSession property of the session manager, through the view's own
         // client.
         var sessionMgr = (SessionManager)view.Client.GetView(view.Client.ServiceContent.SessionManager, new string[] { "CurrentSession" });
         if (sessionMgr.CurrentSession == null)
         {
            throw ExceptionHelper.CreateClientSideException(
                              "Core_GetViObjectByViView_GetMoListFromCmdletParameter_NoSession",
                              ErrorCategory.OperationTimeout,
                              null,                                   // TargetObject
                              null,                                   // InternalException
                              typeof(ViError),                        // ExceptionClass
                              ResourceHelper.ResourceService,         // resource service
                              null,
                              view.MoRef.ToString() // Error message params
                              );
         }

         return sessionMgr.CurrentSession;
      }

      // The generic input list is downcast to the core interop type. MORef is passed as is, so
      // references reach the worker without the lookup above.
      public SdkCmdletWorker CreateWorker(ThreadSafeList outputSink, string connectionId,
          List<VIObjectCoreInterop> moList)
      {
         return new GetVIObjectByVIViewCommandWorker(outputSink, connectionId, CommonUtil.DowncastList<VIObjectCoreInterop, CoreVIObjectCoreInterop>(moList), MORef);
      }

      public void WriteOutput(object obj)
      {
         this.WriteObject(obj);
      }
      #endregion Implementation
   }
}
