using EvteTo.VimAutomation.Sdk.Types.V1;

namespace EvteTo.VimAutomation.ViCore.Types.V1.Host.Networking
{
   /// <summary>
   /// The security policy of a switch or port group: whether it passes all traffic to a promiscuous adapter, accepts
   /// frames a VM sends with another MAC address (forged transmits) and accepts a VM's change of MAC address.
   /// </summary>
   public interface SecurityPolicy : VIObjectCore
   {
      bool AllowPromiscuous { get; }

      bool ForgedTransmits { get; }

      bool MacChanges { get; }
   }

   public interface VirtualSwitchSecurityPolicy : SecurityPolicy
   {
      VirtualSwitch VirtualSwitch { get; }
   }

   /// <summary>
   /// The policy in force on a port group of a standard switch; a setting that is Inherited is its switch's.
   /// </summary>
   public interface VirtualPortgroupSecurityPolicy : SecurityPolicy
   {
      VirtualPortGroup VirtualPortGroup { get; }

      bool AllowPromiscuousInherited { get; }

      bool ForgedTransmitsInherited { get; }

      bool MacChangesInherited { get; }
   }
}
