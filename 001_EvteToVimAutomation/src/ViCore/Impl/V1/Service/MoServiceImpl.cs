/*
 * Reaches raw server views by id. GetViNetView fetches views by reference and drops the ones not
 * found. GetViNetEntityView asks the client to search entity views by type name, optionally
 * starting from a given entity. ToMoRef turns an id into a reference for both methods.
 */
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Linq;
using EvteTo.VimAutomation.ViCore.Common;
using EvteTo.VimAutomation.ViCore.Interop.V1;
using EvteTo.VimAutomation.ViCore.Interop.V1.Service;

namespace EvteTo.VimAutomation.ViCore.Impl.V1.Service
{
   internal class MoServiceImpl : VimServiceBase, MoService
   {
      public MoServiceImpl(VIAutomation client) : base(client)
      {
      }

      public List<Vim.ViewBase> GetViNetView(IEnumerable<string> ids, string[] properties)
      {
         // References without a view are skipped, so the list can be shorter than the ids; the
         // order of the found views follows the ids.
         return ids.Select(id => TryGetView(ToMoRef(id), properties)).Where(view => view != null).ToList();
      }

      public List<Vim.EntityViewBase> GetViNetEntityView(string viewType, string beginEntity, NameValueCollection filter, string[] properties)
      {
         var begin = beginEntity == null ? null : ToMoRef(beginEntity);
         // A begin entity that cannot be fetched, or that is not a managed entity, is rejected
         // before the search.
         if (begin != null && !(TryGetView(begin) is Vim.ManagedEntity))
         {
            throw Util10.ExceptionHelper.NewInvalidArgument("Client20_MoServiceImpl_GetNetInteropEntityView_InvalidBeginEntity", beginEntity, beginEntity);
         }
         // A null begin reference searches without a starting entity.
         return Call(() => Client.VimClient.FindEntityViews(ViewTypes.Find(viewType), begin, filter, properties));
      }

      /// <summary>
      /// The reference of an id; a bare value (also "-value", a reference of no type as text) is both type and value.
      /// </summary>
      internal static Vim.ManagedObjectReference ToMoRef(string id)
      {
         // When ViewConverter gives no reference, every leading hyphen is trimmed, so "-x" and "x"
         // give the same reference, with "x" as both type and value.
         return ViewConverter.ToMoRef(id) ?? new Vim.ManagedObjectReference(id.TrimStart('-'), id.TrimStart('-'));
      }
   }
}
