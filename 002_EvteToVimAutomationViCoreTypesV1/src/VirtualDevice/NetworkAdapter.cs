namespace EvteTo.VimAutomation.ViCore.Types.V1.VirtualDevice
{
   /// <summary>
   /// A virtual network adapter and the network (or distributed port group) it is connected to.
   /// </summary>
   public interface NetworkAdapter : VirtualDevice
   {
      string MacAddress { get; }

      string NetworkName { get; }

      VirtualNetworkAdapterType Type { get; }

      bool WakeOnLanEnabled { get; }

      bool StartConnected { get; }

      bool Connected { get; }
   }

   /// <summary>
   /// The kinds of virtual network adapters; Unknown asks for the non-specific one (Flexible).
   /// </summary>
   public enum VirtualNetworkAdapterType
   {
      Unknown,
      e1000,
      e1000e,
      Flexible,
      Vmxnet,
      EnhancedVmxnet,
      Vmxnet3,
   }
}
