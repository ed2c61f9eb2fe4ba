using EvteTo.VimAutomation.Sdk.Types.V1;

namespace EvteTo.VimAutomation.ViCore.Types.V1.Tagging
{
   /// <summary>
   /// A tag of a category that can be assigned to inventory objects.
   /// </summary>
   public interface Tag : VIObject
   {
      TagCategory Category { get; }

      string Description { get; }
   }
}
