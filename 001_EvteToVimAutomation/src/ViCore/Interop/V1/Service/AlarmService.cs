using System.Collections.Generic;
using EvteTo.VimAutomation.ViCore.Interop.V1.Alarm;

namespace EvteTo.VimAutomation.ViCore.Interop.V1.Service
{
   /// <summary>
   /// The alarm definitions of one connection.
   /// </summary>
   public interface AlarmService
   {
      /// <summary>
      /// The definitions whose names match the name (wildcards).
      /// </summary>
      List<AlarmDefinitionInterop> GetAlarmDefinition(string name);

      /// <summary>
      /// Changes the settings given (null: unchanged) and returns the definition as it is then.
      /// </summary>
      AlarmDefinitionInterop SetAlarmDefinition(AlarmDefinitionInterop alarmDefinition, int? actionRepeatMinutes, string description, bool? enabled,
         string name);
   }
}
