using EvteTo.VimAutomation.Sdk.Types.V1;

namespace EvteTo.VimAutomation.ViCore.Types.V1.Alarm
{
   /// <summary>
   /// An alarm definition: when an alarm goes off and what it does then; ActionRepeatMinutes is how
   /// often its actions repeat (0: they do not).
   /// </summary>
   public interface AlarmDefinition : VIObject
   {
      string Description { get; }

      bool Enabled { get; }

      int ActionRepeatMinutes { get; }
   }
}
