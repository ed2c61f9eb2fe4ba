/*
 * Joins the public alarm definition with the module's inside object view.
 */
using EvteTo.VimAutomation.ViCore.Types.V1.Alarm;

namespace EvteTo.VimAutomation.ViCore.Interop.V1.Alarm
{
   public interface AlarmDefinitionInterop : AlarmDefinition, VIObjectInterop
   {
   }
}
