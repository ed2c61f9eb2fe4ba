namespace EvteTo.VimAutomation.ViCore.Cmdlets.Commands.Base
{
   /// <summary>
   /// The base of the commands that change devices of VMs: they take the devices, confirm the change
   /// of each and reconfigure the devices' VMs through the virtual device service.
   /// </summary>
   public abstract class VirtualDeviceSetter : EvteTo.VimAutomation.ViCore.Util10Ps.BaseCmdlet.BaseCmdlet
   {
   }
}
