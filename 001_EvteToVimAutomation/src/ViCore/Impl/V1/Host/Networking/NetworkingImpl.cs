using EvteTo.VimAutomation.ViCore.Interop.V1;
using EvteTo.VimAutomation.ViCore.Interop.V1.Host.Networking;

namespace EvteTo.VimAutomation.ViCore.Impl.V1.Host.Networking
{
   public class DistributedSwitchImpl : VIObjectImpl<Vim.DistributedVirtualSwitch>, DistributedSwitchInterop
   {
      public DistributedSwitchImpl(VIAutomation client, Vim.DistributedVirtualSwitch view) : base(client, view, "DistributedSwitch")
      {
      }
   }

   public class DistributedPortGroupImpl : VIObjectImpl<Vim.DistributedVirtualPortgroup>, DistributedPortGroupInterop
   {
      public DistributedPortGroupImpl(VIAutomation client, Vim.DistributedVirtualPortgroup view) : base(client, view, "DistributedPortGroup")
      {
      }
   }
}
