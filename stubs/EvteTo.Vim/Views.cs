// Stands in for the platform's web-services client library: views of the objects a server holds.
using System;

namespace EvteTo.Vim
{
   public partial class ViewBase
   {
      public ViewBase(VimClient client, ManagedObjectReference moRef)
      {
         Client = client;
         MoRef = moRef;
      }

      public VimClient Client { get; internal set; }

      public ManagedObjectReference MoRef { get; internal set; }

      internal ViewBase ShallowCopy() => (ViewBase)MemberwiseClone();

      // A call runs on the server's own object behind this view, not on the view.
      internal void Invoke<T>(Action<T> work) where T : ViewBase => Invoke<T, object>(target =>
      {
         work(target);
         return null;
      });

      // The same for a call that answers.
      internal TResult Invoke<T, TResult>(Func<T, TResult> work) where T : ViewBase => Client.LoggedIn().Invoke(MoRef, target => work((T)target));
   }

   public partial class EntityViewBase : ViewBase
   {
      public EntityViewBase(VimClient client, ManagedObjectReference moRef) : base(client, moRef)
      {
      }
   }

   public partial class ManagedEntity : EntityViewBase
   {
      public ManagedEntity(VimClient client, ManagedObjectReference moRef) : base(client, moRef)
      {
      }

      public string Name { get; set; }

      public ManagedEntityStatus OverallStatus { get; set; }

      public ManagedEntityStatus ConfigStatus { get; set; }

      public ManagedObjectReference[] RecentTask { get; set; } = new ManagedObjectReference[0];

      // Starts a task on the server's own object; the task is done (or failed) when this returns.
      internal ManagedObjectReference RunTask<T>(string name, Func<T, object> work) where T : ManagedEntity
      {
         return Client.LoggedIn().RunTask(MoRef, name, target => work((T)target));
      }
   }

   public partial class Task : ViewBase
   {
      public Task(VimClient client, ManagedObjectReference moRef) : base(client, moRef)
      {
      }

      public TaskInfo Info { get; set; }
   }

   public partial class HostSystem : ManagedEntity
   {
      public HostSystem(VimClient client, ManagedObjectReference moRef) : base(client, moRef)
      {
      }

      public HostListSummary Summary { get; set; }

      public HostRuntimeInfo Runtime { get; set; }
   }

   public partial class Datastore : ManagedEntity
   {
      public Datastore(VimClient client, ManagedObjectReference moRef) : base(client, moRef)
      {
      }

      public DatastoreSummary Summary { get; set; }

      public DatastoreInfo Info { get; set; }
   }

   public partial class VimFaultException : Exception
   {
      public VimFaultException(string faultName, string message) : base(message)
      {
         FaultName = faultName;
      }

      // The name of the fault the server answered with, such as InvalidLogin or InvalidPowerState.
      public string FaultName { get; }
   }
}
