/*
 * Implements the Wait-Task cmdlet. GetMoListFromCmdletParameter converts the Task argument into
 * task interop objects. DoWork casts each one back to a Task and converts the list again into the
 * interop form it returns. Beyond that round trip nothing is done here; what happens to the
 * returned tasks is left to BaseCmdlet.
 */
using System.Collections.Generic;
using System.Linq;
using System.Management.Automation;
using EvteTo.VimAutomation.Sdk.Interop.V1;
using EvteTo.VimAutomation.Sdk.Util10;
using EvteTo.VimAutomation.Sdk.Util10Ps;
using EvteTo.VimAutomation.Sdk.Types.V1;
using EvteTo.VimAutomation.ViCore.Util10;

namespace EvteTo.VimAutomation.ViCore.Cmdlets.Commands
{
   [Cmdlet("Wait", "Task")]
   [OutputType(typeof(object))]
   public class WaitTask : EvteTo.VimAutomation.Sdk.Util10Ps.BaseCmdlet.BaseCmdlet
   {
      private EvteTo.VimAutomation.Sdk.Types.V1.Task[] _tasks;

      [ValidateNotNullOrEmpty]
      [Parameter(Mandatory = true, Position = 0, ValueFromPipeline = true)]
      public EvteTo.VimAutomation.Sdk.Types.V1.Task[] Task
      {
         get { return _tasks; }
         set { _tasks = value; }
      }

      protected override void GetMoListFromCmdletParameter(out IList<VIObjectCoreInterop> moList, out string parameterName, out bool isServerParameterObnOnly)
      {
         moList = MoHelper.ConvertToVersion<EvteTo.VimAutomation.Sdk.Interop.V1.Task.TaskInterop>(_tasks).ToArray();
         parameterName = "Task";
         isServerParameterObnOnly = false;
      }

      /// <summary>
      /// Returning an empty list means no default server connection is supplied when none is given.
      /// </summary>
      protected override List<VIConnection> TryGetDefaultConnectionList()
      {
         return new List<VIConnection>();
      }

      protected override List<EvteTo.VimAutomation.Sdk.Interop.V1.Task.TaskInterop> DoWork(VIConnection connection, List<VIObjectCoreInterop> moList)
      {
         var taskList = new List<EvteTo.VimAutomation.Sdk.Types.V1.Task>();
         // The typed foreach casts each element, so a non-Task object in moList raises an
         // InvalidCastException.
         foreach (EvteTo.VimAutomation.Sdk.Types.V1.Task task in moList)
         {
            taskList.Add(task);
         }
         return MoHelper.ConvertToVersion<EvteTo.VimAutomation.Sdk.Interop.V1.Task.TaskInterop>(taskList);
      }

      /// <summary>
      /// Whether obsolete warnings appear follows the global SettingsManager setting.
      /// </summary>
      protected override bool DisplayObsoleteWarnings
      {
         get { return SettingsManager.DisplayObsoleteWarnings; }
      }
   }
}
