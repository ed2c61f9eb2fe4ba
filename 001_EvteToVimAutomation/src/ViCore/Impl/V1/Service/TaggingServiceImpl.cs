using System;
using System.Collections.Generic;
using EvteTo.VimAutomation.Sdk.Util10;
using EvteTo.VimAutomation.ViCore.Interop.V1;
using EvteTo.VimAutomation.ViCore.Interop.V1.Service;
using EvteTo.VimAutomation.ViCore.Interop.V1.Tagging;

namespace EvteTo.VimAutomation.ViCore.Impl.V1.Service
{
   /// <summary>
   /// The tagging service of a connection. The stand-in holds no tags or assignments yet, so it
   /// filters by no tags only; filtering by tags comes with the tags and their assignments.
   /// </summary>
   internal class TaggingServiceImpl : VimServiceBase, TaggingService
   {
      public TaggingServiceImpl(VIAutomation client) : base(client)
      {
      }

      public IEnumerable<T> FilterStreamByTag<T>(IEnumerable<T> stream, IEnumerable<TagInterop> tags) where T : VIObjectCoreInterop
      {
         if (tags.IsEmpty())
         {
            return stream;
         }
         throw new NotSupportedException("Filtering by tag needs the tag assignments of the tagging service.");
      }
   }
}
