using System.Collections.Generic;
using EvteTo.VimAutomation.ViCore.Interop.V1.Tagging;
using EvteTo.VimAutomation.ViCore.Types.V1;

namespace EvteTo.VimAutomation.ViCore.Interop.V1.Service
{
   /// <summary>
   /// The tag categories and tags of one connection and their assignments to inventory objects. Names
   /// take wildcards; null names or categories filter nothing. An id that names nothing is reported
   /// through the error service as ManagedObjectNotFound and the others are still returned. Entity
   /// types are the module's type names (VirtualMachine, VMHost, Cluster, ...; All for every kind); an
   /// unknown one, or the cardinality Undefined, is an InvalidArgument.
   /// </summary>
   public interface TaggingService
   {
      /// <summary>
      /// The objects of the stream that carry one of the tags; with no tags, the whole stream.
      /// </summary>
      IEnumerable<T> FilterStreamByTag<T>(IEnumerable<T> stream, IEnumerable<TagInterop> tags) where T : VIObjectCoreInterop;

      IEnumerable<TagCategoryInterop> GetCategory(string[] name);

      IEnumerable<TagCategoryInterop> GetCategoryById(string[] id);

      /// <summary>
      /// A category whose tags go on the entity types (all kinds when none is given).
      /// </summary>
      TagCategoryInterop NewCategory(string name, string description, Cardinality cardinality, string[] entityType);

      /// <summary>
      /// Changes what is given (not null); the added entity types join the category's own.
      /// </summary>
      TagCategoryInterop SetCategory(TagCategoryInterop category, string name, string description, Cardinality? cardinality, string[] addEntityType);

      /// <summary>
      /// Removes the category with its tags.
      /// </summary>
      void RemoveTagCategory(TagCategoryInterop category);

      IEnumerable<TagInterop> GetTag(string[] name, TagCategoryInterop[] category);

      IEnumerable<TagInterop> GetTagById(string[] id);

      TagInterop NewTag(TagCategoryInterop category, string name, string description);

      /// <summary>
      /// Changes what is given (not null).
      /// </summary>
      TagInterop SetTag(TagInterop tag, string name, string description);

      /// <summary>
      /// Removes the tag with its assignments.
      /// </summary>
      void RemoveTag(TagInterop tag);

      /// <summary>
      /// The assignments of tags (of the categories) to the entities; to every object when no entity
      /// is given.
      /// </summary>
      IEnumerable<TagAssignmentInterop> GetTagAssignment(VIObjectCoreInterop[] entity, TagCategoryInterop[] category);

      TagAssignmentInterop NewTagAssignment(VIObjectCoreInterop entity, TagInterop tag);

      void RemoveTagAssignment(TagAssignmentInterop tagAssignment);
   }
}
