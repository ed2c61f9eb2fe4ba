using System.Collections.Generic;
using EvteTo.VimAutomation.ViCore.Interop.V1.Tagging;

namespace EvteTo.VimAutomation.ViCore.Interop.V1.Service
{
   /// <summary>
   /// The tags of one connection and their assignments to inventory objects.
   /// </summary>
   public interface TaggingService
   {
      /// <summary>
      /// The objects of the stream that carry the tags; with no tags, the whole stream.
      /// </summary>
      IEnumerable<T> FilterStreamByTag<T>(IEnumerable<T> stream, IEnumerable<TagInterop> tags) where T : VIObjectCoreInterop;
   }
}
