// Stands in for the platform's tagging endpoint, which a management server (about apiType="VirtualCenter") offers
// beside its web services: categories of tags (a cardinality, SINGLE or MULTIPLE, and the managed object types their
// tags go on, every type when none is listed), tags in the categories, and the attachments of tags to entities by
// managed object reference. The inventory file holds none of them: each server's are made and changed only through
// these calls, and last as long as the process.
using System;
using System.Collections.Generic;
using System.Linq;

namespace EvteTo.Vim
{
   public partial class TagCategoryInfo : DynamicData
   {
      public string Id { get; set; }
      public string Name { get; set; }
      public string Description { get; set; }
      // SINGLE (an entity carries one tag of the category at most) or MULTIPLE.
      public string Cardinality { get; set; }
      // The types of the entities its tags can be attached to; empty for every type.
      public string[] AssociableTypes { get; set; }
   }

   public partial class TagInfo : DynamicData
   {
      public string Id { get; set; }
      public string CategoryId { get; set; }
      public string Name { get; set; }
      public string Description { get; set; }
   }

   public partial class TagAttachment : DynamicData
   {
      public string TagId { get; set; }
      public ManagedObjectReference Object { get; set; }
   }

   // The calls of the tagging endpoint. An update's spec names the category or tag by its id and leaves the members
   // it does not change null.
   public abstract partial class VimClient
   {
      public TagCategoryInfo[] ListCategories() => LoggedIn().Tagging(server => server.tagCategories.ToArray());

      public TagCategoryInfo CreateCategory(TagCategoryInfo spec) => LoggedIn().Tagging(server => server.CreateCategory(spec));

      public TagCategoryInfo UpdateCategory(TagCategoryInfo spec) => LoggedIn().Tagging(server => server.UpdateCategory(spec));

      // Deletes its tags too.
      public void DeleteCategory(string categoryId) => LoggedIn().Tagging(server => server.DeleteCategory(categoryId));

      public TagInfo[] ListTags() => LoggedIn().Tagging(server => server.tags.ToArray());

      public TagInfo CreateTag(TagInfo spec) => LoggedIn().Tagging(server => server.CreateTag(spec));

      public TagInfo UpdateTag(TagInfo spec) => LoggedIn().Tagging(server => server.UpdateTag(spec));

      // Detaches it from every entity.
      public void DeleteTag(string tagId) => LoggedIn().Tagging(server => server.DeleteTag(tagId));

      public TagAttachment[] ListAttachments() => LoggedIn().Tagging(server => server.tagAttachments.ToArray());

      // Attaching a tag the entity already carries changes nothing.
      public void AttachTag(string tagId, ManagedObjectReference entity) => LoggedIn().Tagging(server => server.AttachTag(tagId, entity));

      public void DetachTag(string tagId, ManagedObjectReference entity) =>
         LoggedIn().Tagging(server => server.tagAttachments.RemoveAll(a => a.TagId == server.FindTag(tagId).Id && a.Object.Equals(entity)));
   }

   public partial class StandInServer
   {
      private static readonly string[] Cardinalities = { "SINGLE", "MULTIPLE" };

      internal readonly List<TagCategoryInfo> tagCategories = new List<TagCategoryInfo>();
      internal readonly List<TagInfo> tags = new List<TagInfo>();
      internal readonly List<TagAttachment> tagAttachments = new List<TagAttachment>();

      // Runs the work on this server's tagging store and hands the client a copy of what it returns. A host has no
      // tagging endpoint.
      internal T Tagging<T>(Func<StandInServer, T> work)
      {
         lock (this)
         {
            if (about.ApiType != "VirtualCenter")
            {
               throw new VimFaultException("NotSupported", $"The server {Address} does not offer tagging.");
            }
            return (T)DynamicData.Copy(work(this));
         }
      }

      internal void Tagging(Action<StandInServer> work) => Tagging<object>(server =>
      {
         work(server);
         return null;
      });

      internal TagCategoryInfo CreateCategory(TagCategoryInfo spec)
      {
         var category = new TagCategoryInfo { Id = "urn:tagging:category:" + Guid.NewGuid(), Description = "", Cardinality = "SINGLE", AssociableTypes = new string[0] };
         tagCategories.Add(ChangeCategory(category, spec));
         return category;
      }

      internal TagCategoryInfo UpdateCategory(TagCategoryInfo spec) => ChangeCategory(FindCategory(spec.Id), spec);

      // A new category needs a name. A new cardinality SINGLE needs every entity to carry one tag of the category at
      // most; entity types can only be added.
      private TagCategoryInfo ChangeCategory(TagCategoryInfo category, TagCategoryInfo spec)
      {
         bool created = !tagCategories.Contains(category);
         if (spec.Name != null || created)
         {
            Unique(spec.Name, tagCategories.Where(c => c != category).Select(c => c.Name), "category");
         }
         if (spec.Cardinality != null && !Cardinalities.Contains(spec.Cardinality))
         {
            throw new VimFaultException("InvalidArgument", $"The cardinality '{spec.Cardinality}' is none of {string.Join(", ", Cardinalities)}.");
         }
         if (spec.Cardinality == "SINGLE" && tagAttachments.GroupBy(a => a.Object).Any(g => g.Count(a => FindTag(a.TagId).CategoryId == category.Id) > 1))
         {
            throw new VimFaultException("InvalidArgument", $"An entity carries more than one tag of the category '{category.Name}'.");
         }
         if (!created && spec.AssociableTypes?.Length > 0 && (category.AssociableTypes.Length == 0 || category.AssociableTypes.Except(spec.AssociableTypes).Any()))
         {
            throw new VimFaultException("InvalidArgument", $"The entity types of the category '{category.Name}' can only be added to.");
         }
         category.Name = spec.Name ?? category.Name;
         category.Description = spec.Description ?? category.Description;
         category.Cardinality = spec.Cardinality ?? category.Cardinality;
         category.AssociableTypes = spec.AssociableTypes ?? category.AssociableTypes;
         return category;
      }

      internal void DeleteCategory(string categoryId)
      {
         var category = FindCategory(categoryId);
         tags.Where(t => t.CategoryId == category.Id).Select(t => t.Id).ToList().ForEach(DeleteTag);
         tagCategories.Remove(category);
      }

      internal TagInfo CreateTag(TagInfo spec)
      {
         var tag = new TagInfo { Id = "urn:tagging:tag:" + Guid.NewGuid(), CategoryId = FindCategory(spec.CategoryId).Id, Description = "" };
         tags.Add(ChangeTag(tag, spec));
         return tag;
      }

      internal TagInfo UpdateTag(TagInfo spec) => ChangeTag(FindTag(spec.Id), spec);

      // A new tag needs a name; tag names are unique within their category.
      private TagInfo ChangeTag(TagInfo tag, TagInfo spec)
      {
         if (spec.Name != null || !tags.Contains(tag))
         {
            Unique(spec.Name, tags.Where(t => t != tag && t.CategoryId == tag.CategoryId).Select(t => t.Name), "tag");
         }
         tag.Name = spec.Name ?? tag.Name;
         tag.Description = spec.Description ?? tag.Description;
         return tag;
      }

      internal void DeleteTag(string tagId)
      {
         var tag = FindTag(tagId);
         tagAttachments.RemoveAll(a => a.TagId == tag.Id);
         tags.Remove(tag);
      }

      // The entity must be of a type the category allows, and carry no other tag of a SINGLE category.
      internal void AttachTag(string tagId, ManagedObjectReference entity)
      {
         var tag = FindTag(tagId);
         var category = FindCategory(tag.CategoryId);
         var name = ((ManagedEntity)Lookup(entity)).Name;
         if (category.AssociableTypes.Length > 0 && !category.AssociableTypes.Contains(entity.Type))
         {
            throw new VimFaultException("InvalidArgument", $"Tags of the category '{category.Name}' cannot be attached to '{name}' ({entity.Type}).");
         }
         var carried = tagAttachments.Where(a => a.Object.Equals(entity)).Select(a => FindTag(a.TagId)).ToList();
         if (carried.Any(t => t.Id == tag.Id))
         {
            return;
         }
         if (category.Cardinality == "SINGLE" && carried.Any(t => t.CategoryId == category.Id))
         {
            throw new VimFaultException("InvalidArgument", $"'{name}' already carries a tag of the category '{category.Name}', which allows one.");
         }
         tagAttachments.Add(new TagAttachment { TagId = tag.Id, Object = entity });
      }

      private TagCategoryInfo FindCategory(string id) => tagCategories.FirstOrDefault(c => c.Id == id) ?? throw NotFound(id);

      internal TagInfo FindTag(string id) => tags.FirstOrDefault(t => t.Id == id) ?? throw NotFound(id);

      private static VimFaultException NotFound(string id) => new VimFaultException("ManagedObjectNotFound", $"No category or tag has the id '{id}'.");

      private static void Unique(string name, IEnumerable<string> others, string kind)
      {
         if (string.IsNullOrEmpty(name) || others.Contains(name, StringComparer.OrdinalIgnoreCase))
         {
            throw new VimFaultException(string.IsNullOrEmpty(name) ? "InvalidArgument" : "AlreadyExists", $"The {kind} name '{name}' is empty or already taken.");
         }
      }
   }
}
