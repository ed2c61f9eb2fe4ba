using System;
using System.Linq;
using EvteTo.VimAutomation.Sdk.Types.V1;
using EvteTo.VimAutomation.ViCore.Impl.V1.Service;
using EvteTo.VimAutomation.ViCore.Interop.V1;
using EvteTo.VimAutomation.ViCore.Interop.V1.Task;

namespace EvteTo.VimAutomation.ViCore.Impl.V1.Task
{
   /// <summary>
   /// A task that a service started on the server. Wait ends when the task does, with the task's fault
   /// as the module's error; Result is the task's result, an entity (or each of a list of entities) as
   /// the module's object.
   /// </summary>
   public class TaskImpl : TaskInterop
   {
      private readonly VIAutomation _client;
      private readonly Vim.ManagedObjectReference _moRef;
      private readonly Func<object> _result;

      /// <summary>
      /// result, when given, reads what the task made once it succeeded, for a task whose own result
      /// is empty (such as the new device of a reconfiguration).
      /// </summary>
      public TaskImpl(VIAutomation client, Vim.ManagedObjectReference moRef, Func<object> result = null)
      {
         _client = client;
         _moRef = moRef;
         _result = result;
      }

      public string Id
      {
         get { return _moRef.ToString(); }
      }

      public string Uid
      {
         get { return DistinguishedName.AppendRdn(_client.ConnectionId, "Task", Id); }
      }

      public TaskState State
      {
         get
         {
            switch (Info.State)
            {
               case Vim.TaskInfoState.success:
                  return TaskState.Success;
               case Vim.TaskInfoState.error:
                  return TaskState.Error;
               default:
                  return TaskState.Running;
            }
         }
      }

      public object Result
      {
         get
         {
            var result = Info.Result;
            if (_result != null)
            {
               return State == TaskState.Success ? _result() : null;
            }
            return result is Vim.ManagedObjectReference[] moRefs
               ? moRefs.Select(ObjectOf).ToArray()
               : result is Vim.ManagedObjectReference moRef ? ObjectOf(moRef) : result;
         }
      }

      // Reached through the inside view only.
      VIAutomation VIObjectCoreInterop.Client
      {
         get { return _client; }
      }

      private Vim.TaskInfo Info
      {
         get { return ((Vim.Task)VimServiceBase.Call(() => _client.VimClient.GetView(_moRef, null))).Info; }
      }

      private object ObjectOf(Vim.ManagedObjectReference moRef)
      {
         return ViewConverter.ToObject(_client, moRef) ?? (object)moRef;
      }

      public void Wait()
      {
         VimServiceBase.Call(() => _client.VimClient.WaitForTask(_moRef));
      }
   }
}
