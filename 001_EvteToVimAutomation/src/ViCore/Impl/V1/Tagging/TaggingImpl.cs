/*
 * Wraps tag categories, tags and tag assignments read from the server's tagging endpoint as
 * read-only objects. Each passes the client, an id and a type name to VIObjectCoreImpl. A tag
 * holds its category object, and an assignment holds both its tag and its entity.
 */
using EvteTo.VimAutomation.Sdk.Types.V1;
using EvteTo.VimAutomation.ViCore.Interop.V1;
using EvteTo.VimAutomation.ViCore.Interop.V1.Tagging;
using EvteTo.VimAutomation.ViCore.Types.V1;
using EvteTo.VimAutomation.ViCore.Types.V1.Tagging;

namespace EvteTo.VimAutomation.ViCore.Impl.V1.Tagging
{
   // The objects of the server's tagging endpoint, as they were when read.

   public class TagCategoryImpl : VIObjectCoreImpl, TagCategoryInterop
   {
      public TagCategoryImpl(VIAutomation client, Vim.TagCategoryInfo info, string[] entityType) : base(client, info.Id, "TagCategory")
      {
         Name = info.Name;
         Description = info.Description;
         // Only the exact strings "SINGLE" and "MULTIPLE" are mapped. Any other value, including
         // lowercase or null, becomes Undefined.
         Cardinality = info.Cardinality == "SINGLE" ? Cardinality.Single : info.Cardinality == "MULTIPLE" ? Cardinality.Multiple : Cardinality.Undefined;
         // The array is stored as given, so later changes to it show through EntityType.
         EntityType = entityType;
      }

      public string Name { get; }

      public string Description { get; }

      public Cardinality Cardinality { get; }

      public string[] EntityType { get; }

      public override string ToString()
      {
         return Name;
      }
   }

   public class TagImpl : VIObjectCoreImpl, TagInterop
   {
      public TagImpl(VIAutomation client, Vim.TagInfo info, TagCategory category) : base(client, info.Id, "Tag")
      {
         Name = info.Name;
         Description = info.Description;
         Category = category;
      }

      public string Name { get; }

      public string Description { get; }

      public TagCategory Category { get; }

      public override string ToString()
      {
         return Name;
      }
   }

   /// <summary>
   /// Its Id joins the tag's and the entity's.
   /// </summary>
   public class TagAssignmentImpl : VIObjectCoreImpl, TagAssignmentInterop
   {
      /// <summary>
      /// For example, tag id "t1" and entity id "vm-5" give the id "t1,vm-5".
      /// </summary>
      public TagAssignmentImpl(VIAutomation client, Tag tag, VIObjectCore entity) : base(client, tag.Id + "," + entity.Id, "TagAssignment")
      {
         Tag = tag;
         Entity = entity;
      }

      public Tag Tag { get; }

      public VIObjectCore Entity { get; }
   }
}
