using System;
using System.Collections.Generic;
using System.Management.Automation;
using System.Reflection;
using EvteTo.VimAutomation.ViCore.Interop.V1.Srm;
using EvteTo.VimAutomation.Sdk.Interop.V1;
using EvteTo.VimAutomation.Sdk.Interop.V1.Task;
using EvteTo.VimAutomation.ViCore.Util10Ps.BaseCmdlet;
using EvteTo.VimAutomation.Sdk.Util10Ps.BaseCmdlet;
using EvteTo.VimAutomation.Sdk.Util10;
using EvteTo.VimAutomation.ViCore.Util10;
using EvteTo.VimAutomation.ViCore.Types.V1.Srm;
using EvteTo.VimAutomation.Sdk.Types.V1;
using EvteTo.VimAutomation.Sdk.Types.V1.ErrorHandling.VimException;
using EvteTo.VimAutomation.Logging.SoapInterceptor;
using BaseCmdlet = EvteTo.VimAutomation.Sdk.Util10Ps.BaseCmdlet.BaseCmdlet;

namespace EvteTo.VimAutomation.ViCore.Cmdlets.Commands.Srm
{
   /// <summary>
   /// Base for commands that act on disaster-recovery servers; the work is split per connection and
   /// handed to the client-based DoWork overload.
   /// </summary>
   public abstract class BaseSrmCmdlet : BaseCmdlet
   {
      /// <summary>
      /// Reads and writes the same global variable that Connect-SrmServer fills, so default servers
      /// added there are seen here.
      /// </summary>
      protected PSSessionManager<SrmServerInterop> SessionManager = new PSSessionManager<SrmServerInterop>(String.Format("global:{0}", ConnectSrmServer.DefaultSrmServerVariableName));
      private SrmClientInterop[] _defaultClientList;

      /// <summary>
      /// Perform the actual work of the cmdlet for supplied client and objects in the mo list.
      /// 
      /// This method will be called multiple times - once per unique client in the MoList
      /// </summary>
      /// <param name="client">The SrmClient associated with the MO(s)</param>
      /// <param name="moList">The list of objects to work on</param>
      /// <returns>A list of tasks (or null) that the calling API can return to the 
      /// remoting system</returns>
      protected abstract List<TaskInterop> DoWork(SrmClientInterop client, List<VIObjectCoreInterop> moList);

      protected override bool DisplayObsoleteWarnings
      {
         get { return SettingsManager.DisplayObsoleteWarnings; }
      }

      protected override void BeginProcessingErrorHandled()
      {
         // Logging starts only after the base setup has run, so base failures are not logged by
         // this cmdlet.
         base.BeginProcessingErrorHandled();

         // always use the log if enabled
         LoggingHelper.StartLogging();
      }

      protected override void EndProcessingErrorHandled()
      {
         try
         {
            // Logging is stopped before the base cleanup; any failure in either is rethrown as a
            // terminating error.
            LoggingHelper.StopLogging();
            _messageHelper.LogDebug(null);
            base.EndProcessingErrorHandled();
         }
         catch (Exception ex)
         {
            ProcessException(ex);
         }
      }

      protected override void ProcessRecordErrorHandled()
      {
         try
         {
            base.ProcessRecordErrorHandled();
         }
         catch (Exception ex)
         {
            ProcessException(ex);
         }
      }

      protected override void BeforeDoWork(VIConnection connection, List<VIObjectCoreInterop> moList)
      {
         base.BeforeDoWork(connection, moList);

         if (connection != null)
         {
            // The connection is assumed to be an SRM server here; any other connection type makes
            // this cast throw.
            var srm = (SrmServerInterop)connection;
            var client = srm.GetClient();
            // The connection is verified before any work, so a stale session fails here rather
            // than midway through DoWork.
            client.ConnectivityService.TryVerifyIsConnected();
         }
         LoggingHelper.StartLogging();
      }

      protected sealed override List<TaskInterop> DoWork(VIConnection connection, List<VIObjectCoreInterop> moList)
      {
         SrmClientInterop client = null;

         // A null or non-SRM connection yields a null client, and the overload must then handle a
         // null client.
         if (connection != null && connection is SrmServerInterop)
         {
            client = MoHelper.ConvertToVersion<SrmServerInterop>(connection).GetClient();
         }

         return DoWork(client, moList);
      }

      protected override void ClearPipelineScopedCache()
      {         
      }

      protected override void BindParameters()
      {
      }

      protected override List<VIConnection> TryGetDefaultConnectionList()
      {
         var defaultConnections = SessionManager.GetDefaultServersFromPSVariable(SessionState);

         // An empty default list is reported as not connected instead of returning an empty list,
         // so callers never get zero connections back from here.
         if (defaultConnections == null || defaultConnections.Length == 0)
         {
            MessageHelper.ThrowNotConnectedError();
         }

         return CommonUtil.UpcastList<SrmServer, VIConnection>(defaultConnections);
      }

      /// <summary>
      /// Helper method for writing exceptions.
      /// </summary>
      /// <param name="ex">The exception that will be written.</param>
      protected void ProcessException(Exception ex)
      {
         if (ex is VimException)
         {
            _messageHelper.ThrowTerminatingError((VimException)ex);
         }
         else
         {
            // Only a string stored under "ConnectionId" in the exception data is passed on; any
            // other value type would fail this cast.
            string cId = ex.Data.Contains("ConnectionId") ? (string)ex.Data["ConnectionId"] : null;
            _messageHelper.ThrowTerminatingError(ex, cId);
         }
      }
      #region Overridden methods

      /// <summary>
      /// Used for getting the connection list from the the cmdlet's parameter. This is done in the
      /// default parameter set resolution, where the parameter is "Server".
      /// Returns <c>NULL</c> if the parameter was not used.
      /// </summary>
      /// <returns>The connection list from cmdlet's parameter.</returns>
      internal protected static List<VIConnection> GetConnectionListFromParameter(SrmServer[] servers)
      {
         List<VIConnection> result = null;

         // Null input gives null, not an empty list, so callers can tell an unused parameter from
         // an empty one.
         if (servers != null)
         {
            result = new List<VIConnection>();
            foreach (var item in servers)
            {
               result.Add(item);
            }            
         }

         return result;
      }

      /// <summary>
      /// Used as cached data when calling GetDefaultViServerList.
      /// </summary>
      internal protected SrmClientInterop[] DefaultClientList
      {
         get
         {
            // Loaded once per cmdlet instance; if no default servers exist the field stays null
            // and the variable is read again on the next access.
            if (_defaultClientList == null)
            {
               var defaultServers = SessionManager.GetDefaultServersFromPSVariable(SessionState);
               if (defaultServers != null)
               {
                  _defaultClientList = Array.ConvertAll(defaultServers, input => input.GetClient());
               }                  
            }
            return _defaultClientList;
         }
      }

      /// <summary>
      /// Returns a list with the value of the Server parameter.
      /// </summary>
      public override List<VIConnection> ConnectionListFromParameter
      {
         get
         {
            List<VIConnection> result = null;

            // Found by reflection, so any derived cmdlet with a "Server" property of a connection
            // type (single or array) is picked up without an override.
            PropertyInfo parameterObj = GetType().GetProperty("Server");
            if (parameterObj != null)
            {
               object parameterValue = parameterObj.GetValue(this, null);

               if (parameterValue != null && IsVIConnectionParameter(parameterObj))
               {
                  // An array property is copied as is; a single value is wrapped in a one-element
                  // array.
                  result = new List<VIConnection>(parameterObj.PropertyType.IsArray
                     ? (VIConnection[])parameterValue
                     : new[] { (VIConnection)parameterValue });
               }
            }
            return result;
         }
      }

      /// <summary>
      /// Verifies if the specified parameter has a type inherited from VIConnection.
      /// </summary>
      /// <param name="parameter">The parameter of the Cmdlet class.</param>
      /// <returns>True - if the <paramref name="parameter"/> is of type or
      /// array of VIConnection derived type; False - otherwise.</returns>
      protected static bool IsVIConnectionParameter(PropertyInfo parameter)
      {
         // For arrays the element type is checked, so both VIConnection and VIConnection[] kinds
         // of property qualify.
         Type parameterType = parameter.PropertyType.IsArray
            ? parameter.PropertyType.GetElementType()
            : parameter.PropertyType;

         return typeof(VIConnection).IsAssignableFrom(parameterType);
      }
      #endregion

      protected override void DoWrite(object obj, string connectionId)
      {
         // Null results are dropped; collections are enumerated so each element is written
         // separately.
         if (obj != null)
         {
            WriteObject(obj, true);
         }
      }
   }
}
