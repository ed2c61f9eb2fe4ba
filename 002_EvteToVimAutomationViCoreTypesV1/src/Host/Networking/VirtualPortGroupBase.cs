using EvteTo.VimAutomation.Sdk.Types.V1;

namespace EvteTo.VimAutomation.ViCore.Types.V1.Host.Networking
{
   /// <summary>
   /// A port group: of a standard switch (VirtualPortGroup) or of a distributed switch
   /// (DistributedPortGroup).
   /// </summary>
   public interface VirtualPortGroupBase : VIObject
   {
      VirtualSwitchBase VirtualSwitch { get; }
   }

   /// <summary>
   /// A port group of a standard switch; VLanId 0 is no VLAN.
   /// </summary>
   public interface VirtualPortGroup : VirtualPortGroupBase
   {
      int VLanId { get; }
   }

   public interface DistributedPortGroup : VirtualPortGroupBase
   {
   }
}
