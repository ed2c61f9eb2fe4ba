// Stands in for the platform's web-services client library and its management server: the service instance and the
// session manager (whose current session is the calling client's, readable without a session), taking over a session
// by its key, views fetched with only the named properties, and folders taking in entities of the kinds they hold.
using System;
using System.Collections.Generic;
using System.Linq;

namespace EvteTo.Vim
{
   public partial class ServiceContent
   {
      public ManagedObjectReference SessionManager { get; set; }
   }

   // The server itself: what a client reads first.
   public partial class ServiceInstance : ViewBase
   {
      public ServiceInstance(VimClient client, ManagedObjectReference moRef) : base(client, moRef)
      {
      }
   }

   public partial class SessionManager : ViewBase
   {
      public SessionManager(VimClient client, ManagedObjectReference moRef) : base(client, moRef)
      {
      }

      // The session of the client that fetched this view; null when it holds none (any more).
      public UserSession CurrentSession { get; set; }
   }

   public partial class Folder
   {
      // The kinds of entities the folder holds (view class names, such as Datastore or StoragePod).
      public string[] ChildType { get; set; }

      // Moves the entities into this folder; the task's result is the moved entities.
      public ManagedObjectReference MoveIntoFolder_Task(ManagedObjectReference[] list) =>
         RunTask<Folder>(nameof(MoveIntoFolder_Task), folder => Client.Server.MoveIntoFolder(folder, list));
   }

   public abstract partial class VimClient
   {
      // Presents the key of a session this client did not log in to, as a client that holds its cookie does; null
      // (and no session) when the server holds no session of that key.
      public UserSession UseSession(string sessionSecret)
      {
         SessionSecret = sessionSecret;
         var session = ((SessionManager)GetView(ServiceContent.SessionManager, null)).CurrentSession;
         if (session == null)
         {
            SessionSecret = null;
         }
         return session;
      }

      // A fetched copy with only the named properties (paths such as Runtime.PowerState, in any case) and the others
      // cleared; every property when none are named. Values that cannot be empty stay as they are.
      private static T Only<T>(T value, IEnumerable<string> paths)
      {
         if (paths == null || value == null)
         {
            return value;
         }
         foreach (var property in value.GetType().GetProperties()
                     .Where(p => p.SetMethod != null && p.DeclaringType != typeof(ViewBase) && !p.PropertyType.IsValueType))
         {
            var named = paths.Where(path => path.Split('.')[0].Equals(property.Name, StringComparison.OrdinalIgnoreCase)).ToList();
            var inner = named.Where(path => path.Contains('.')).Select(path => path.Substring(path.IndexOf('.') + 1)).ToList();
            object kept = named.Count == 0 ? null : inner.Count < named.Count ? property.GetValue(value) : Only(property.GetValue(value), inner);
            property.SetValue(value, kept);
         }
         return value;
      }
   }

   public partial class StandInServer
   {
      private static readonly Dictionary<string, string[]> FolderChildTypes = new Dictionary<string, string[]>
      {
         [""] = new[] { "Folder", "Datacenter" },
         ["vm"] = new[] { "Folder", "VirtualMachine", "VirtualApp" },
         ["host"] = new[] { "Folder", "ComputeResource" },
         ["datastore"] = new[] { "Folder", "Datastore", "StoragePod" },
         ["network"] = new[] { "Folder", "Network", "DistributedVirtualSwitch" },
         ["pod"] = new[] { "Datastore" },
      };

      private readonly ManagedObjectReference sessionManager = new ManagedObjectReference("SessionManager", "SessionManager");

      private void AddServiceObjects()
      {
         Add(new SessionManager(null, sessionManager));
         Add(new ServiceInstance(null, new ManagedObjectReference("ServiceInstance", "ServiceInstance")));
      }

      // An entity goes into a folder that holds its kind, in its own datacenter; all move, or none.
      internal ManagedObjectReference[] MoveIntoFolder(Folder folder, ManagedObjectReference[] list)
      {
         var entities = list.Select(moRef => (ManagedEntity)Lookup(moRef)).ToList();
         foreach (var entity in entities)
         {
            if (!Kinds(entity.GetType()).Any(folder.ChildType.Contains))
            {
               throw new VimFaultException("NotSupported", $"The folder '{folder.Name}' cannot hold the {entity.GetType().Name} '{entity.Name}'.");
            }
            if (!Equals(DatacenterOf(entity), DatacenterOf(folder)))
            {
               throw new VimFaultException("InvalidArgument", $"The {entity.GetType().Name} '{entity.Name}' cannot leave its datacenter.");
            }
         }
         foreach (var entity in entities)
         {
            if (Lookup(entity.Parent) is Folder from)
            {
               from.ChildEntity = from.ChildEntity.Where(child => !child.Equals(entity.MoRef)).ToArray();
            }
            AddEntity(entity, folder);
         }
         return list;
      }

      private static IEnumerable<string> Kinds(Type type)
      {
         for (; type != typeof(ManagedEntity); type = type.BaseType)
         {
            yield return type.Name;
         }
      }
   }
}
