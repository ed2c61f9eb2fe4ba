using EvteTo.VimAutomation.Sdk.Types.V1;

namespace EvteTo.VimAutomation.ViCore.Types.V1.Alarm
{
   /// <summary>
   /// An alarm definition: when an alarm goes off and what it does then.
   /// </summary>
   public interface AlarmDefinition : VIObject
   {
   }
}
