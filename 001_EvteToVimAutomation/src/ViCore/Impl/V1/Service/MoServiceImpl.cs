using System.Collections.Generic;
using System.Collections.Specialized;
using System.Linq;
using EvteTo.VimAutomation.Sdk.Util10.ErrorHandling;
using EvteTo.VimAutomation.ViCore.Cmdlets.Commands;
using EvteTo.VimAutomation.ViCore.Common;
using EvteTo.VimAutomation.ViCore.Interop.V1;
using EvteTo.VimAutomation.ViCore.Interop.V1.Service;
using EvteTo.VimAutomation.ViCore.Types.V1.ErrorHandling;
using ErrorCategory = EvteTo.VimAutomation.Sdk.Types.V1.ErrorHandling.VimException.ErrorCategory;

namespace EvteTo.VimAutomation.ViCore.Impl.V1.Service
{
   internal class MoServiceImpl : VimServiceBase, MoService
   {
      public MoServiceImpl(VIAutomation client) : base(client)
      {
      }

      public List<Vim.ViewBase> GetViNetView(IEnumerable<string> ids, string[] properties)
      {
         return ids.Select(id => TryGetView(ToMoRef(id), properties)).Where(view => view != null).ToList();
      }

      public List<Vim.EntityViewBase> GetViNetEntityView(string viewType, string beginEntity, NameValueCollection filter, string[] properties)
      {
         var begin = beginEntity == null ? null : ToMoRef(beginEntity);
         if (begin != null && !(TryGetView(begin) is Vim.ManagedEntity))
         {
            throw ExceptionHelper.CreateClientSideException("Client20_MoServiceImpl_GetNetInteropEntityView_InvalidBeginEntity",
               ErrorCategory.InvalidArgument, beginEntity, null, typeof(InvalidArgument), ResourceHelper.ResourceService, null, beginEntity);
         }
         return Call(() => Client.VimClient.FindEntityViews(ViewTypes.Find(viewType), begin, filter, properties));
      }

      private static Vim.ManagedObjectReference ToMoRef(string id)
      {
         return ViewConverter.ToMoRef(id) ?? new Vim.ManagedObjectReference(id.TrimStart('-'), id.TrimStart('-'));
      }
   }
}
