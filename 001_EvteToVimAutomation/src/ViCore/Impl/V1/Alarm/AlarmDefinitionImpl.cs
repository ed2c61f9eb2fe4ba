/*
 * Copies an alarm's name, description, enabled flag and action frequency from the server's alarm
 * view when built, so the object keeps them as they were read; its Id is the alarm's reference.
 */
using EvteTo.VimAutomation.ViCore.Interop.V1;
using EvteTo.VimAutomation.ViCore.Interop.V1.Alarm;

namespace EvteTo.VimAutomation.ViCore.Impl.V1.Alarm
{
   public class AlarmDefinitionImpl : VIObjectCoreImpl, AlarmDefinitionInterop
   {
      internal AlarmDefinitionImpl(VIAutomation client, Vim.Alarm alarm) : base(client, alarm.MoRef.ToString(), "AlarmDefinition")
      {
         Name = alarm.Info.Name;
         Description = alarm.Info.Description;
         Enabled = alarm.Info.Enabled;
         // Integer division drops the remainder: a frequency of 90 gives 1, and anything under 60
         // gives 0.
         ActionRepeatMinutes = alarm.Info.ActionFrequency / 60;
      }

      public string Name { get; }

      public string Description { get; }

      public bool Enabled { get; }

      public int ActionRepeatMinutes { get; }
   }
}
