using EvteTo.VimAutomation.Sdk.Types.V1;
using EvteTo.VimAutomation.ViCore.Types.V1.Inventory;

namespace EvteTo.VimAutomation.ViCore.Types.V1.Host.Networking
{
   /// <summary>
   /// A switch: a standard switch of one host (VirtualSwitch) or a distributed switch (DistributedSwitch).
   /// </summary>
   public interface VirtualSwitchBase : VIObject
   {
   }

   /// <summary>
   /// A standard switch of one host: its ports, its MTU in bytes and the names of the physical NICs it uplinks
   /// through.
   /// </summary>
   public interface VirtualSwitch : VirtualSwitchBase
   {
      VMHost VMHost { get; }

      int NumPorts { get; }

      int Mtu { get; }

      string[] Nic { get; }
   }
}
