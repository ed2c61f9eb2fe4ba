using EvteTo.VimAutomation.Sdk.Types.V1;

namespace EvteTo.VimAutomation.ViCore.Types.V1.Tagging
{
   /// <summary>
   /// A tag assigned to an inventory object.
   /// </summary>
   public interface TagAssignment : VIObjectCore
   {
      Tag Tag { get; }

      VIObjectCore Entity { get; }
   }
}
