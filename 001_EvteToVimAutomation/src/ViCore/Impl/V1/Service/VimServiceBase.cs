using System;
using System.Collections.Generic;
using System.Linq;
using EvteTo.VimAutomation.Sdk.Interop.V1;
using EvteTo.VimAutomation.Sdk.Types.V1.ErrorHandling.VimException;
using EvteTo.VimAutomation.Sdk.Util10;
using EvteTo.VimAutomation.Sdk.Util10.ErrorHandling;
using EvteTo.VimAutomation.ViCore.Cmdlets.Commands;
using EvteTo.VimAutomation.ViCore.Interop.V1;
using EvteTo.VimAutomation.ViCore.Interop.V1.Inventory;
using EvteTo.VimAutomation.ViCore.Types.V1.ErrorHandling;
using ErrorCategory = EvteTo.VimAutomation.Sdk.Types.V1.ErrorHandling.VimException.ErrorCategory;
using Matcher = EvteTo.VimAutomation.Sdk.Util10Ps.CommonUtil;
using MoRef = EvteTo.Vim.ManagedObjectReference;

namespace EvteTo.VimAutomation.ViCore.Impl.V1.Service
{
   /// <summary>
   /// What the services of a connection share: the client's calls, with the server's faults as the
   /// module's errors, and the queries of the inventory tree.
   /// </summary>
   internal abstract class VimServiceBase
   {
      protected VimServiceBase(VIAutomation client)
      {
         Client = client;
      }

      protected VIAutomation Client { get; }

      /// <summary>
      /// The call, with a fault of the server as the module's error (ManagedObjectNotFound for an
      /// object the server does not hold, DuplicateName for a name that is taken, NotAuthenticated for an
      /// ended session, else the class of Types.V1.ErrorHandling that bears the fault's name, such as
      /// InvalidName, or a VimException).
      /// </summary>
      internal static T Call<T>(Func<T> call)
      {
         try
         {
            return call();
         }
         catch (Vim.VimFaultException fault) when (fault.FaultName == "ManagedObjectNotFound")
         {
            throw new ManagedObjectNotFound("Core_VimService_" + fault.FaultName, ErrorCategory.ObjectNotFound, fault.Message, innerException: fault);
         }
         catch (Vim.VimFaultException fault) when (fault.FaultName == "DuplicateName")
         {
            throw new DuplicateName("Core_VimService_" + fault.FaultName, ErrorCategory.InvalidArgument, fault.Message, innerException: fault);
         }
         catch (Vim.VimFaultException fault) when (fault.FaultName == "NotAuthenticated")
         {
            throw new NotAuthenticated("Core_VimService_" + fault.FaultName, ErrorCategory.AuthenticationError, fault.Message, innerException: fault);
         }
         catch (Vim.VimFaultException fault)
         {
            var type = typeof(ManagedObjectNotFound).Assembly.GetType(typeof(ManagedObjectNotFound).Namespace + "." + fault.FaultName);
            throw (VimException)Activator.CreateInstance(type != null && typeof(VimException).IsAssignableFrom(type) ? type : typeof(VimException),
               "Core_VimService_" + fault.FaultName, ErrorCategory.InvalidOperation, fault.Message, VimExceptionSeverity.Error, null, fault, null, null);
         }
      }

      internal static void Call(Action call)
      {
         Call(() =>
         {
            call();
            return true;
         });
      }

      /// <summary>
      /// The view of any object of the server, such as a host's manager.
      /// </summary>
      protected T GetView<T>(MoRef moRef) where T : Vim.ViewBase
      {
         return Call(() => (T)Client.VimClient.GetView(moRef, null));
      }

      /// <summary>
      /// The error of an object of a host's configuration that its host no longer holds under that name.
      /// </summary>
      protected static ManagedObjectNotFound NotFound(string typeName, string name)
      {
         return (ManagedObjectNotFound)ExceptionHelper.CreateClientSideException("Core_VimService_HostObjectNotFound", ErrorCategory.ObjectNotFound,
            name, null, typeof(ManagedObjectNotFound), ResourceHelper.ResourceService, null, typeName, name);
      }

      protected Vim.ManagedEntity GetView(MoRef moRef)
      {
         return GetView<Vim.ManagedEntity>(moRef);
      }

      protected Vim.ManagedEntity GetView(VIObjectInterop obj)
      {
         return GetView(ViewConverter.ToMoRef(obj.Id));
      }

      /// <summary>
      /// One of the host's managers (network, storage or datastore system), as it is now.
      /// </summary>
      protected T HostManager<T>(VIObjectInterop host, Func<Vim.HostConfigManager, MoRef> manager) where T : Vim.ViewBase
      {
         return GetView<T>(manager(((Vim.HostSystem)GetView(host)).ConfigManager));
      }

      /// <summary>
      /// The view of the reference with the named properties (all when null), or null when the server
      /// holds no such object.
      /// </summary>
      protected Vim.ViewBase TryGetView(MoRef moRef, string[] properties = null)
      {
         try
         {
            return moRef == null ? null : Call(() => Client.VimClient.GetView(moRef, properties));
         }
         catch (ManagedObjectNotFound)
         {
            return null;
         }
      }

      protected IEnumerable<Vim.ManagedEntity> FindViews(Type viewType, MoRef beginEntity)
      {
         return Call(() => Client.VimClient.FindEntityViews(viewType, beginEntity, null, null)).Cast<Vim.ManagedEntity>();
      }

      /// <summary>
      /// The objects of a kind of view by id, or else under the locations (see InventoryService),
      /// narrowed by name.
      /// </summary>
      protected IEnumerable<T> Find<T>(Type viewType, string[] ids, string[] names, IEnumerable<VIObjectInterop> locations, bool recursive)
         where T : class, VIObjectInterop
      {
         var found = ids.IsEmpty()
            ? Under<T>(viewType, locations, recursive)
            : ids.Select(id => ById<T>(viewType, id)).Where(obj => obj != null);
         return Named(found, names);
      }

      /// <summary>
      /// The objects whose names match one of the names (with wildcards); all of them without names.
      /// </summary>
      protected static IEnumerable<T> Named<T>(IEnumerable<T> objects, string[] names) where T : VIObjectInterop
      {
         var patterns = names == null ? null : Matcher.CreateMatcher(names);
         return objects.Where(obj => patterns == null || Matcher.MatchAny(patterns, obj.Name));
      }

      protected IEnumerable<T> ToObjects<T>(IEnumerable<MoRef> moRefs) where T : class
      {
         return moRefs.Distinct().Select(moRef => ViewConverter.ToObject(Client, GetView(moRef)) as T).Where(obj => obj != null);
      }

      /// <summary>
      /// The objects each kind of related objects relates to: an object passes when it is among those
      /// of every kind given (null or empty kinds do not count).
      /// </summary>
      protected IEnumerable<T> RelatedTo<T>(IEnumerable<T> objects, Func<VIObjectInterop, IEnumerable<MoRef>> relation,
         params IEnumerable<VIObjectInterop>[] kinds) where T : VIObjectInterop
      {
         var sets = kinds.Where(kind => !kind.IsEmpty()).Select(kind => new HashSet<MoRef>(kind.SelectMany(relation))).ToList();
         return objects.Where(obj => sets.All(set => set.Contains(ViewConverter.ToMoRef(obj.Id))));
      }

      /// <summary>
      /// The entities the object is placed in, nearest first.
      /// </summary>
      protected IEnumerable<MoRef> Ancestors(MoRef moRef)
      {
         for (var parent = GetView(moRef).Parent; parent != null; parent = GetView(parent).Parent)
         {
            yield return parent;
         }
      }

      /// <summary>
      /// The hosts an object relates to: a host itself, a VM's or template's host, the hosts that
      /// mount a datastore (of a datastore cluster), that run the VMs of a pool, or that are members
      /// of a distributed switch.
      /// </summary>
      protected IEnumerable<MoRef> HostsOf(VIObjectInterop related)
      {
         switch (GetView(related))
         {
            case Vim.HostSystem host:
               return new[] { host.MoRef };
            case Vim.VirtualMachine vm:
               return new[] { vm.Runtime.Host };
            case Vim.Datastore datastore:
               return datastore.Host.Select(mount => mount.Key);
            case Vim.StoragePod pod:
               return FindViews(typeof(Vim.Datastore), pod.MoRef).SelectMany(datastore => ((Vim.Datastore)datastore).Host.Select(mount => mount.Key));
            case Vim.ResourcePool pool:
               return FindViews(typeof(Vim.VirtualMachine), pool.MoRef).Select(vm => ((Vim.VirtualMachine)vm).Runtime.Host);
            case Vim.DistributedVirtualSwitch dvs:
               return dvs.Summary.HostMember;
            default:
               return Enumerable.Empty<MoRef>();
         }
      }

      /// <summary>
      /// The snapshots of the trees, each before those taken from it.
      /// </summary>
      internal static IEnumerable<Vim.VirtualMachineSnapshotTree> Snapshots(IEnumerable<Vim.VirtualMachineSnapshotTree> trees)
      {
         return (trees ?? Enumerable.Empty<Vim.VirtualMachineSnapshotTree>()).SelectMany(tree => Snapshots(tree.ChildSnapshotList).Prepend(tree));
      }

      private IEnumerable<T> Under<T>(Type viewType, IEnumerable<VIObjectInterop> locations, bool recursive) where T : class
      {
         var begins = locations.IsEmpty() ? new MoRef[] { null } : locations.Select(location => ViewConverter.ToMoRef(location.Id));
         var seen = new HashSet<MoRef>();
         foreach (var begin in begins)
         {
            foreach (var view in FindViews(viewType, begin))
            {
               if ((begin == null || recursive || begin.Equals(VisibleParent(view))) && seen.Add(view.MoRef)
                   && ViewConverter.ToObject(Client, view) is T obj)
               {
                  yield return obj;
               }
            }
         }
      }

      /// <summary>
      /// The object's id that names nothing of the kind is reported as ManagedObjectNotFound (through
      /// the error service, so a callback scope may collect it) and gives null.
      /// </summary>
      private T ById<T>(Type viewType, string id) where T : class
      {
         var view = TryGetView(ViewConverter.ToMoRef(id));
         if (viewType.IsInstanceOfType(view) && ViewConverter.ToObject(Client, view) is T found)
         {
            return found;
         }
         ReportNotFound(id);
         return null;
      }

      /// <summary>
      /// Reports the id as ManagedObjectNotFound through the error service, so a callback scope may
      /// collect it.
      /// </summary>
      protected static void ReportNotFound(string id)
      {
         CoreServiceFactory.CoreService.ErrorService.ProcessError(ExceptionHelper.CreateClientSideException(
            "Core_VimService_ById_ManagedObjectNotFound", ErrorCategory.ObjectNotFound, id, null, typeof(ManagedObjectNotFound),
            ResourceHelper.ResourceService, null, id));
      }

      /// <summary>
      /// The parent as users see the inventory: a datacenter's own folders and a standalone host's
      /// compute resource are passed over.
      /// </summary>
      private MoRef VisibleParent(Vim.ManagedEntity entity)
      {
         var parent = entity.Parent;
         while (parent != null)
         {
            var view = GetView(parent);
            bool hidden = (view is Vim.ComputeResource && !(view is Vim.ClusterComputeResource))
               || (view is Vim.Folder && view.Parent?.Type == "Datacenter");
            if (!hidden)
            {
               return parent;
            }
            parent = view.Parent;
         }
         return null;
      }
   }
}
