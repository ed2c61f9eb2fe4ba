using System;
using System.Collections.Generic;
using System.Linq;
using EvteTo.VimAutomation.Sdk.Types.V1;
using EvteTo.VimAutomation.Sdk.Util10;
using EvteTo.VimAutomation.ViCore.Impl.V1.Tagging;
using EvteTo.VimAutomation.ViCore.Interop.V1;
using EvteTo.VimAutomation.ViCore.Interop.V1.Service;
using EvteTo.VimAutomation.ViCore.Interop.V1.Tagging;
using EvteTo.VimAutomation.ViCore.Types.V1;
using EvteTo.VimAutomation.ViCore.Types.V1.Host.Networking;
using SharedParameterHelper = EvteTo.VimAutomation.ViCore.Util10.SharedParameterHelper;

namespace EvteTo.VimAutomation.ViCore.Impl.V1.Service
{
   /// <summary>
   /// The tagging service of a connection, through the server's tagging endpoint: categories and tags
   /// as the server holds them now, and their assignments, which the server keeps by managed object
   /// reference and this service turns back into the module's objects.
   /// </summary>
   internal class TaggingServiceImpl : VimServiceBase, TaggingService
   {
      private const string AllEntityTypes = "All";

      // The module's names of the kinds of objects that tags go on, and the server's types of their references.
      private static readonly Dictionary<string, string> EntityTypes = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase)
      {
         ["VirtualMachine"] = "VirtualMachine",
         ["VMHost"] = "HostSystem",
         ["Cluster"] = "ClusterComputeResource",
         ["Datacenter"] = "Datacenter",
         ["Folder"] = "Folder",
         ["Datastore"] = "Datastore",
         ["DatastoreCluster"] = "StoragePod",
         ["ResourcePool"] = "ResourcePool",
         ["VApp"] = "VirtualApp",
         ["VirtualPortGroup"] = "Network",
         ["DistributedSwitch"] = "DistributedVirtualSwitch",
         ["DistributedPortGroup"] = "DistributedVirtualPortgroup",
      };

      public TaggingServiceImpl(VIAutomation client) : base(client)
      {
      }

      /// <summary>
      /// The categories and tags of the name (with wildcards) on a server that offers tagging; the
      /// name lookup's finder (ObnArgumentTransformationAttribute.Finders).
      /// </summary>
      internal static IEnumerable<object> FindByName(VIAutomation client, string name)
      {
         if (!SharedParameterHelper.SupportsTagging(client))
         {
            return Enumerable.Empty<object>();
         }
         var tagging = client.InventoryService.TaggingService;
         return tagging.GetCategory(new[] { name }).Concat<object>(tagging.GetTag(new[] { name }, null));
      }

      public IEnumerable<T> FilterStreamByTag<T>(IEnumerable<T> stream, IEnumerable<TagInterop> tags) where T : VIObjectCoreInterop
      {
         if (tags.IsEmpty())
         {
            return stream;
         }
         var tagIds = new HashSet<string>(tags.Select(tag => tag.Id));
         var tagged = new HashSet<Vim.ManagedObjectReference>(Call(() => Client.VimClient.ListAttachments())
            .Where(attachment => tagIds.Contains(attachment.TagId)).Select(attachment => attachment.Object));
         return stream.Where(obj => tagged.Contains(ViewConverter.ToMoRef(obj.Id)));
      }

      public IEnumerable<TagCategoryInterop> GetCategory(string[] name)
      {
         return Named(Categories(), name);
      }

      public IEnumerable<TagCategoryInterop> GetCategoryById(string[] id)
      {
         return ById(Categories(), id);
      }

      public TagCategoryInterop NewCategory(string name, string description, Cardinality cardinality, string[] entityType)
      {
         var spec = new Vim.TagCategoryInfo { Name = name, Description = description, Cardinality = ToServer(cardinality), AssociableTypes = ToServer(entityType) };
         return ToCategory(Call(() => Client.VimClient.CreateCategory(spec)));
      }

      /// <summary>
      /// Entity types are added to the category's: it stays for every kind when it was, and becomes
      /// so when All is added.
      /// </summary>
      public TagCategoryInterop SetCategory(TagCategoryInterop category, string name, string description, Cardinality? cardinality, string[] addEntityType)
      {
         var spec = new Vim.TagCategoryInfo { Id = category.Id, Name = name, Description = description, Cardinality = cardinality.HasValue ? ToServer(cardinality.Value) : null };
         if (!addEntityType.IsEmpty())
         {
            var added = ToServer(addEntityType);
            var current = Call(() => Client.VimClient.ListCategories()).FirstOrDefault(c => c.Id == category.Id)?.AssociableTypes ?? new string[0];
            spec.AssociableTypes = current.Length == 0 || added.Length == 0 ? new string[0] : current.Union(added).ToArray();
         }
         return ToCategory(Call(() => Client.VimClient.UpdateCategory(spec)));
      }

      public void RemoveTagCategory(TagCategoryInterop category)
      {
         Call(() => Client.VimClient.DeleteCategory(category.Id));
      }

      public IEnumerable<TagInterop> GetTag(string[] name, TagCategoryInterop[] category)
      {
         return Named(Tags().Where(tag => category == null || category.Any(c => c.Id == tag.Category?.Id)), name);
      }

      public IEnumerable<TagInterop> GetTagById(string[] id)
      {
         return ById(Tags(), id);
      }

      public TagInterop NewTag(TagCategoryInterop category, string name, string description)
      {
         var spec = new Vim.TagInfo { CategoryId = category.Id, Name = name, Description = description };
         return ToTag(Call(() => Client.VimClient.CreateTag(spec)), Categories());
      }

      public TagInterop SetTag(TagInterop tag, string name, string description)
      {
         var spec = new Vim.TagInfo { Id = tag.Id, Name = name, Description = description };
         return ToTag(Call(() => Client.VimClient.UpdateTag(spec)), Categories());
      }

      public void RemoveTag(TagInterop tag)
      {
         Call(() => Client.VimClient.DeleteTag(tag.Id));
      }

      /// <summary>
      /// The given entities stand for themselves in their assignments; without them each assigned
      /// entity becomes the module's object of its kind, and a host's network the port groups of that
      /// name on its hosts (ToMoRef).
      /// </summary>
      public IEnumerable<TagAssignmentInterop> GetTagAssignment(VIObjectCoreInterop[] entity, TagCategoryInterop[] category)
      {
         var tags = GetTag(null, category).ToDictionary(tag => tag.Id);
         var entities = entity.IsEmpty() ? null : entity.GroupBy(ToMoRef).ToDictionary(g => g.Key, g => (VIObjectCore)g.First());
         var assignments = new List<TagAssignmentInterop>();
         foreach (var attachment in Call(() => Client.VimClient.ListAttachments()))
         {
            VIObjectCore target = null;
            if (tags.TryGetValue(attachment.TagId, out var tag)
                && (entities == null || entities.TryGetValue(attachment.Object, out target)))
            {
               assignments.AddRange((target != null ? new[] { target } : ToObjects(attachment.Object)).Select(t => new TagAssignmentImpl(Client, tag, t)));
            }
         }
         return assignments;
      }

      private IEnumerable<VIObjectCore> ToObjects(Vim.ManagedObjectReference moRef)
      {
         var view = GetView(moRef);
         var obj = ViewConverter.ToObject(Client, view);
         return obj != null ? new[] { obj } : view is Vim.Network network
            ? Client.VirtualNetworkService.GetHostNetworkObjects(network.Name).OfType<VirtualPortGroup>().Where(portGroup => ToMoRef(portGroup).Equals(moRef))
            : Enumerable.Empty<VIObjectCore>();
      }

      public TagAssignmentInterop NewTagAssignment(VIObjectCoreInterop entity, TagInterop tag)
      {
         Call(() => Client.VimClient.AttachTag(tag.Id, ToMoRef(entity)));
         return new TagAssignmentImpl(Client, tag, entity);
      }

      public void RemoveTagAssignment(TagAssignmentInterop tagAssignment)
      {
         Call(() => Client.VimClient.DetachTag(tagAssignment.Tag.Id, ToMoRef(tagAssignment.Entity)));
      }

      /// <summary>
      /// The server's reference of an entity; a host's port group is on the server its host's network of that name.
      /// </summary>
      private Vim.ManagedObjectReference ToMoRef(VIObjectCore entity)
      {
         if (!(entity is VirtualPortGroup portGroup))
         {
            return ViewConverter.ToMoRef(entity.Id);
         }
         var host = ViewConverter.ToMoRef(((VirtualSwitch)portGroup.VirtualSwitch).VMHost.Id);
         return FindViews(typeof(Vim.Network), null).OfType<Vim.Network>()
            .FirstOrDefault(network => !(network is Vim.DistributedVirtualPortgroup) && network.Name == portGroup.Name && network.Host.Contains(host))?.MoRef
            ?? throw NotFound("VirtualPortGroup", portGroup.Name);
      }

      private List<TagCategoryInterop> Categories()
      {
         return Call(() => Client.VimClient.ListCategories()).Select(ToCategory).ToList();
      }

      private List<TagInterop> Tags()
      {
         var categories = Categories();
         return Call(() => Client.VimClient.ListTags()).Select(info => ToTag(info, categories)).ToList();
      }

      /// <summary>
      /// A category of no listed server types goes on every kind (All).
      /// </summary>
      private TagCategoryInterop ToCategory(Vim.TagCategoryInfo info)
      {
         var entityType = info.AssociableTypes.Length == 0
            ? new[] { AllEntityTypes }
            : info.AssociableTypes.Select(type => EntityTypes.FirstOrDefault(e => e.Value == type).Key ?? type).ToArray();
         return new TagCategoryImpl(Client, info, entityType);
      }

      private TagInterop ToTag(Vim.TagInfo info, List<TagCategoryInterop> categories)
      {
         return new TagImpl(Client, info, categories.FirstOrDefault(category => category.Id == info.CategoryId));
      }

      /// <summary>
      /// The objects of the ids, in their order; an id of none is reported (ReportNotFound).
      /// </summary>
      private static List<T> ById<T>(List<T> objects, string[] ids) where T : VIObjectCoreInterop
      {
         var found = new List<T>();
         foreach (var id in ids)
         {
            var match = objects.Where(obj => obj.Id == id).ToList();
            if (match.Count == 0)
            {
               ReportNotFound(id);
            }
            found.AddRange(match);
         }
         return found;
      }

      private static string ToServer(Cardinality cardinality)
      {
         if (cardinality == Cardinality.Undefined)
         {
            throw Util10.ExceptionHelper.NewInvalidArgument("ViCore_SetTagCategory_TryValidateParameterList_OnBeginProcessing_InvalidCardinality", cardinality);
         }
         return cardinality == Cardinality.Single ? "SINGLE" : "MULTIPLE";
      }

      /// <summary>
      /// The server's types of the entity types; none, for every kind, when no type or All is given.
      /// </summary>
      private static string[] ToServer(string[] entityType)
      {
         var types = new List<string>();
         foreach (var name in entityType ?? new string[0])
         {
            if (string.Equals(name, AllEntityTypes, StringComparison.OrdinalIgnoreCase))
            {
               return new string[0];
            }
            if (!EntityTypes.TryGetValue(name, out var type))
            {
               throw Util10.ExceptionHelper.NewInvalidArgument("ViCore_TaggingService_InvalidEntityType", name, name, string.Join(", ", EntityTypes.Keys.Append(AllEntityTypes)));
            }
            types.Add(type);
         }
         return types.Distinct().ToArray();
      }
   }
}
