using EvteTo.VimAutomation.Sdk.Types.V1;

namespace EvteTo.VimAutomation.ViCore.Types.V1.Host.Networking
{
   /// <summary>
   /// A port group: of a standard switch (VirtualPortGroup) or of a distributed switch
   /// (DistributedPortGroup).
   /// </summary>
   public interface VirtualPortGroupBase : VIObject
   {
   }

   public interface VirtualPortGroup : VirtualPortGroupBase
   {
   }

   public interface DistributedPortGroup : VirtualPortGroupBase
   {
   }
}
