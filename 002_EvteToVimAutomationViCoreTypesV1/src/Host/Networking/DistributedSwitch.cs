namespace EvteTo.VimAutomation.ViCore.Types.V1.Host.Networking
{
   /// <summary>
   /// A distributed switch: one switch across its member hosts.
   /// </summary>
   public interface DistributedSwitch : VirtualSwitchBase
   {
   }
}
