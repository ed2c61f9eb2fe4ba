using EvteTo.VimAutomation.ViCore.Types.V1.Tagging;

namespace EvteTo.VimAutomation.ViCore.Interop.V1.Tagging
{
   // The inside views of tags, their categories and their assignments.

   public interface TagInterop : Tag, VIObjectInterop
   {
   }

   public interface TagCategoryInterop : TagCategory, VIObjectInterop
   {
   }

   public interface TagAssignmentInterop : TagAssignment, VIObjectCoreInterop
   {
   }
}
