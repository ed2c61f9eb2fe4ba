/*
 * Inside views of host services and start policies; the alias exists because VMStartPolicy inside
 * that namespace names the namespace.
 */
using EvteTo.VimAutomation.ViCore.Types.V1.Host;
using VMStartPolicyType = EvteTo.VimAutomation.ViCore.Types.V1.Host.VMStartPolicy.VMStartPolicy;

namespace EvteTo.VimAutomation.ViCore.Interop.V1.Host
{
   public interface HostServiceInterop : HostService, VIObjectCoreInterop
   {
   }
}

namespace EvteTo.VimAutomation.ViCore.Interop.V1.Host.VMStartPolicy
{
   public interface VMStartPolicyInterop : VMStartPolicyType, VIObjectCoreInterop
   {
   }
}
