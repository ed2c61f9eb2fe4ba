using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Management.Automation;
using System.Reflection;
using System.Runtime.ExceptionServices;
using EvteTo.VimAutomation.Sdk.Impl.V1;
using EvteTo.VimAutomation.Sdk.Interop.V1;
using EvteTo.VimAutomation.Sdk.Interop.V1.Task;
using EvteTo.VimAutomation.Sdk.Types.V1;
using EvteTo.VimAutomation.Sdk.Types.V1.ErrorHandling.VimException;
using EvteTo.VimAutomation.Sdk.Util10;
using EvteTo.VimAutomation.Sdk.Util10.ErrorHandling;
using EvteTo.VimAutomation.ViCore.Cmdlets.Commands;
using EvteTo.VimAutomation.ViCore.Types.V1.ErrorHandling;
using ErrorCategory = EvteTo.VimAutomation.Sdk.Types.V1.ErrorHandling.VimException.ErrorCategory;

namespace EvteTo.VimAutomation.Sdk.Util10Ps.BaseCmdlet
{
   /// <summary>
   /// The pipeline every command of the module runs: validation hooks, the objects of the command's
   /// parameters, the connections to work on (the Server parameter or else the default ones), the
   /// work per connection (in parallel for a ParallelConnectionExecutor), errors through the error
   /// service, and the results of the tasks the work started.
   /// </summary>
   public abstract class BaseCmdlet : PSCmdlet, IErrorWriter
   {
      protected string _opName;
      protected readonly MessageHelper _messageHelper;
      protected readonly OutputHelper _outputHelper;
      protected readonly ParameterBackupHelper _parameterBackupHelper;
      protected readonly UidDispatchHelper _uidDispatchHelper = new UidDispatchHelper();
      private readonly List<string> _obsoleteWarnings = new List<string>();
      private readonly HashSet<string> _obsoleteWarningsShown = new HashSet<string>();

      /// <summary>
      /// The names that the binding of the parameters did not find, written before the work.
      /// </summary>
      internal readonly List<VimException> BindingErrors = new List<VimException>();

      /// <summary>
      /// The parameters the command line gave, known from BeginProcessing on; a parameter bound after it takes a pipeline object.
      /// </summary>
      internal ICollection<string> CommandLineParameters { get; private set; }

      protected BaseCmdlet()
      {
         _messageHelper = new MessageHelper(this);
         _outputHelper = new OutputHelper(this);
         _parameterBackupHelper = new ParameterBackupHelper(this);
      }

      protected MessageHelper MessageHelper
      {
         get { return _messageHelper; }
      }

      /// <summary>
      /// Types of the objects the cmdlet changes or reads; the base does not filter its output by them.
      /// </summary>
      protected virtual Type[] AffectedObjectTypes
      {
         get { return null; }
      }

      /// <summary>
      /// True to write the started tasks instead of waiting for their results.
      /// </summary>
      protected virtual bool ShouldRunAsync
      {
         get { return false; }
      }

      /// <summary>
      /// The connections of the command's Server parameter, or null when it was not given.
      /// </summary>
      public virtual List<VIConnection> ConnectionListFromParameter
      {
         get { return null; }
      }

      /// <summary>
      /// Whether the command writes warnings about the obsolete parameters it was given.
      /// </summary>
      protected virtual bool DisplayObsoleteWarnings
      {
         get { return true; }
      }

      /// <summary>
      /// The objects the command's parameters name; a command that takes none leaves the list null.
      /// </summary>
      protected virtual void GetMoListFromCmdletParameter(out IList<VIObjectCoreInterop> moList, out string parameterName, out bool isServerParameterObnOnly)
      {
         moList = null;
         parameterName = null;
         isServerParameterObnOnly = false;
      }

      protected abstract List<TaskInterop> DoWork(VIConnection connection, List<VIObjectCoreInterop> moList);

      protected virtual List<VIConnection> TryGetDefaultConnectionList()
      {
         return new List<VIConnection>();
      }

      protected virtual void TryValidateParameterList_OnBeginProcessing()
      {
      }

      /// <summary>
      /// False skips the current pipeline object.
      /// </summary>
      protected virtual bool TryValidateParameterListEx_OnProcessRecord()
      {
         return true;
      }

      protected virtual void BeforeDoWork(VIConnection connection, List<VIObjectCoreInterop> moList)
      {
      }

      /// <summary>
      /// Settles what the parameters leave open before the objects of a pipeline input are read.
      /// </summary>
      protected virtual void BindParameters()
      {
      }

      /// <summary>
      /// Drops what the command kept for the length of the pipeline.
      /// </summary>
      protected virtual void ClearPipelineScopedCache()
      {
      }

      /// <summary>
      /// Queues a warning about an obsolete command or parameter; the queue is written before the
      /// work of each record (a message registered with once only the first time), unless
      /// DisplayObsoleteWarnings is off.
      /// </summary>
      protected void RegisterObsoleteWarning(string message, bool once)
      {
         if (!once || !_obsoleteWarningsShown.Contains(message))
         {
            _obsoleteWarnings.Add(message);
         }
      }

      private void WriteObsoleteWarnings()
      {
         foreach (var message in _obsoleteWarnings.Distinct())
         {
            _obsoleteWarningsShown.Add(message);
            if (DisplayObsoleteWarnings)
            {
               WriteWarning(message);
            }
         }
         _obsoleteWarnings.Clear();
      }

      private void WriteBindingErrors()
      {
         // PowerShell may transform a positional argument more than once.
         BindingErrors.DistinctBy(e => e.Message).ToList().ForEach(CoreServiceFactory.CoreService.ErrorService.ProcessError);
         BindingErrors.Clear();
      }

      /// <summary>
      /// Sets a parameter as the base settles it or puts it back; a warning its setter queues is not the user's.
      /// </summary>
      internal void SetParameter(PropertyInfo property, object value)
      {
         int queued = _obsoleteWarnings.Count;
         property.SetValue(this, value);
         _obsoleteWarnings.RemoveRange(queued, _obsoleteWarnings.Count - queued);
      }

      protected virtual void DoWrite(object obj, string connectionId)
      {
         WriteObject(obj, true);
      }

      /// <summary>
      /// Writes the object and keeps it for ReportErrorIfNotFound.
      /// </summary>
      public new void WriteObject(object sendToPipeline)
      {
         _outputHelper.Add(sendToPipeline);
         base.WriteObject(sendToPipeline);
      }

      public new void WriteObject(object sendToPipeline, bool enumerateCollection)
      {
         var items = enumerateCollection ? LanguagePrimitives.GetEnumerable(sendToPipeline) : null;
         if (items == null)
         {
            WriteObject(sendToPipeline);
            return;
         }
         foreach (var item in items)
         {
            WriteObject(item);
         }
      }

      protected virtual void BeginProcessingErrorHandled()
      {
         TryValidateParameterList_OnBeginProcessing();
      }

      protected virtual void ProcessRecordErrorHandled()
      {
         if (!TryValidateParameterListEx_OnProcessRecord())
         {
            return;
         }

         BindParameters();
         GetMoListFromCmdletParameter(out var moList, out _, out _);
         var connections = ConnectionListFromParameter ?? TryGetDefaultConnectionList();
         var onConnections = ObnArgumentTransformationAttribute.OnConnections(moList, connections);
         foreach (var mo in moList?.Except(onConnections) ?? Enumerable.Empty<VIObjectCoreInterop>())
         {
            CoreServiceFactory.CoreService.ErrorService.ProcessError(ExceptionHelper.CreateClientSideException(
               "Core_BaseCmdlet_NotOnServers", ErrorCategory.ObjectNotFound, mo, null, typeof(VimException), ResourceHelper.ResourceService,
               null, (mo as NamedObject)?.Name ?? mo.Uid, string.Join(", ", connections.Select(c => c.Name))));
         }
         if (moList?.Count > 0 && onConnections.Count == 0)
         {
            // Every object was found by name on other servers: there is nothing to work on.
            return;
         }
         moList = onConnections;

         var tasks = this is ParallelConnectionExecutor executor
            ? RunWorkers(executor, GroupByConnection(moList, connections))
            : RunSequentially(GroupByConnection(moList, connections));

         WriteTaskResults(tasks);
      }

      protected virtual void EndProcessingErrorHandled()
      {
         ClearPipelineScopedCache();
      }

      protected sealed override void BeginProcessing()
      {
         using (ErrorServiceImpl.Enter(this))
         {
            WriteBindingErrors();
            CommandLineParameters = MyInvocation.BoundParameters.Keys.ToList();
            BeginProcessingErrorHandled();
            WriteObsoleteWarnings();
            _uidDispatchHelper.Simplify(this);
            _parameterBackupHelper.Backup();
         }
      }

      protected sealed override void ProcessRecord()
      {
         using (ErrorServiceImpl.Enter(this))
         {
            try
            {
               WriteBindingErrors();
               WriteObsoleteWarnings();
               _uidDispatchHelper.Simplify(this);
               ProcessRecordErrorHandled();
            }
            finally
            {
               _parameterBackupHelper.Restore();
            }
         }
      }

      protected sealed override void EndProcessing()
      {
         using (ErrorServiceImpl.Enter(this))
         {
            EndProcessingErrorHandled();
         }
      }

      void IErrorWriter.WriteError(VimException exception)
      {
         if (exception is ManagedObjectNotFound)
         {
            _outputHelper.ReportedNotFound.Add(exception.ErrorRecord.TargetObject);
         }
         WriteError(exception.ErrorRecord);
      }

      void IErrorWriter.ThrowTerminatingError(VimException exception)
      {
         ThrowTerminatingError(exception.ErrorRecord);
      }

      /// <summary>
      /// Without objects the work runs once on each connection; objects go, in their order, to the
      /// connection their Uid names (null when it is not in the list).
      /// </summary>
      private static List<KeyValuePair<string, (VIConnection Connection, List<VIObjectCoreInterop> MoList)>> GroupByConnection(
         IList<VIObjectCoreInterop> moList, List<VIConnection> connections)
      {
         var groups = new List<KeyValuePair<string, (VIConnection, List<VIObjectCoreInterop>)>>();
         if (moList == null || moList.Count == 0)
         {
            foreach (var connection in connections ?? new List<VIConnection>())
            {
               groups.Add(new KeyValuePair<string, (VIConnection, List<VIObjectCoreInterop>)>(connection.Uid, (connection, null)));
            }
            return groups;
         }

         foreach (var mo in moList)
         {
            string connectionId = DistinguishedName.GetConnectionDn(mo.Uid);
            int index = groups.FindIndex(g => g.Key == connectionId);
            if (index < 0)
            {
               var connection = connections?.FirstOrDefault(c => c.Uid == connectionId);
               groups.Add(new KeyValuePair<string, (VIConnection, List<VIObjectCoreInterop>)>(
                  connectionId, (connection, new List<VIObjectCoreInterop>())));
               index = groups.Count - 1;
            }
            groups[index].Value.Item2.Add(mo);
         }
         return groups;
      }

      private List<TaskInterop> RunSequentially(List<KeyValuePair<string, (VIConnection Connection, List<VIObjectCoreInterop> MoList)>> groups)
      {
         var tasks = new List<TaskInterop>();
         foreach (var group in groups)
         {
            try
            {
               BeforeDoWork(group.Value.Connection, group.Value.MoList);
               var started = DoWork(group.Value.Connection, group.Value.MoList);
               if (started != null)
               {
                  tasks.AddRange(started);
               }
            }
            catch (VimException e)
            {
               // A failure on one connection is written and the other connections still run.
               CoreServiceFactory.CoreService.ErrorService.ProcessError(e);
            }
         }
         return tasks;
      }

      private List<TaskInterop> RunWorkers(ParallelConnectionExecutor executor,
         List<KeyValuePair<string, (VIConnection Connection, List<VIObjectCoreInterop> MoList)>> groups)
      {
         var sink = new ThreadSafeList();
         var workers = groups.Select(g => executor.CreateWorker(sink, g.Key, g.Value.MoList)).ToList();
         var running = workers.Select(w => System.Threading.Tasks.Task.Run(() => w.DoWork())).ToArray();

         // Output is written while the workers run, since only this thread may write.
         var all = (IAsyncResult)System.Threading.Tasks.Task.WhenAll(running);
         while (!all.AsyncWaitHandle.WaitOne(50))
         {
            WriteSink(executor, sink);
         }
         WriteSink(executor, sink);

         var tasks = new List<TaskInterop>();
         foreach (var run in running)
         {
            if (run.IsFaulted)
            {
               var error = run.Exception.InnerException;
               if (error is VimException vimException)
               {
                  CoreServiceFactory.CoreService.ErrorService.ProcessError(vimException);
                  continue;
               }
               ExceptionDispatchInfo.Capture(error).Throw();
            }
            if (run.Result != null)
            {
               tasks.AddRange(run.Result);
            }
         }
         return tasks;
      }

      private void WriteSink(ParallelConnectionExecutor executor, ThreadSafeList sink)
      {
         foreach (var item in sink.TakeAll())
         {
            if (item is CmdletWorker.WorkerError error)
            {
               CoreServiceFactory.CoreService.ErrorService.ProcessErrorEnsureNonTerminating(error.Exception);
            }
            else
            {
               _outputHelper.Add(item);
               executor.WriteOutput(item);
            }
         }
      }

      /// <summary>
      /// With RunAsync the tasks are written; otherwise each is waited for and its results are written.
      /// </summary>
      private void WriteTaskResults(List<TaskInterop> tasks)
      {
         foreach (var task in tasks)
         {
            if (ShouldRunAsync)
            {
               WriteObject(task);
               continue;
            }

            try
            {
               task.Wait();
            }
            catch (VimException e)
            {
               CoreServiceFactory.CoreService.ErrorService.ProcessError(e);
               continue;
            }

            var results = task.Result is IEnumerable list && !(task.Result is string)
               ? list.Cast<object>()
               : new[] { task.Result };
            foreach (var result in results.Where(r => r != null))
            {
               _outputHelper.Add(result);
               DoWrite(result, DistinguishedName.GetConnectionDn(task.Uid));
            }
         }
      }
   }
}
