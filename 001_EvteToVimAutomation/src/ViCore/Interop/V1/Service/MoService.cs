using System.Collections.Generic;
using System.Collections.Specialized;
using EvteTo.Vim;

namespace EvteTo.VimAutomation.ViCore.Interop.V1.Service
{
   /// <summary>
   /// The server's own views of one connection, as its client library fetches them. Ids are managed
   /// object references as text ("Type-value"; an id with no type takes its value as its type).
   /// Properties name the properties to fetch (paths such as Runtime.PowerState); null fetches all.
   /// </summary>
   public interface MoService
   {
      /// <summary>
      /// The views of the ids the server holds; the others give nothing.
      /// </summary>
      List<ViewBase> GetViNetView(IEnumerable<string> ids, string[] properties);

      /// <summary>
      /// The entity views of the view type (by its class name) under the begin entity (everywhere
      /// when null), whose properties at the filter's paths match its regular expressions. A begin
      /// entity the server does not hold is an InvalidArgument.
      /// </summary>
      List<EntityViewBase> GetViNetEntityView(string viewType, string beginEntity, NameValueCollection filter, string[] properties);
   }
}
