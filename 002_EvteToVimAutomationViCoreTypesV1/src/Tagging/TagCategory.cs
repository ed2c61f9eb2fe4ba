using EvteTo.VimAutomation.Sdk.Types.V1;

namespace EvteTo.VimAutomation.ViCore.Types.V1.Tagging
{
   /// <summary>
   /// A category of tags: how many of its tags an object may carry, and the kinds of objects (the
   /// module's type names, such as VirtualMachine or VMHost; "All" for every kind) its tags go on.
   /// </summary>
   public interface TagCategory : VIObject
   {
      string Description { get; }

      Cardinality Cardinality { get; }

      string[] EntityType { get; }
   }
}
