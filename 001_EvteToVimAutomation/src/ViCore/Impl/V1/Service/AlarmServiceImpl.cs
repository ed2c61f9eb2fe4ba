/*
 * Reads and changes alarm definitions through the server's alarm manager. Reading builds one
 * definition object per alarm and filters the result by name. A change first reads the alarm,
 * fills every setting the caller left null from the alarm's current info, sends the whole
 * specification, and then reads the alarm again for the result.
 */
using System.Collections.Generic;
using System.Linq;
using EvteTo.VimAutomation.ViCore.Impl.V1.Alarm;
using EvteTo.VimAutomation.ViCore.Interop.V1;
using EvteTo.VimAutomation.ViCore.Interop.V1.Alarm;
using EvteTo.VimAutomation.ViCore.Interop.V1.Service;

namespace EvteTo.VimAutomation.ViCore.Impl.V1.Service
{
   /// <summary>
   /// The alarms of the server's alarm manager. The server replaces an alarm's settings as a whole, so
   /// a change sends the settings not given as they are.
   /// </summary>
   internal class AlarmServiceImpl : VimServiceBase, AlarmService
   {
      public AlarmServiceImpl(VIAutomation client) : base(client)
      {
      }

      public List<AlarmDefinitionInterop> GetAlarmDefinition(string name)
      {
         var manager = GetView<Vim.AlarmManager>(Client.VimClient.ServiceContent.AlarmManager);
         // The manager is asked with no entity, and each returned reference becomes a definition
         // object holding its own view.
         var alarms = Call(() => manager.GetAlarm(null)).Select(alarm => (AlarmDefinitionInterop)new AlarmDefinitionImpl(Client, GetView<Vim.Alarm>(alarm)));
         // The single name is wrapped in an array because Named filters by a list of names.
         return Named(alarms, new[] { name }).ToList();
      }

      public AlarmDefinitionInterop SetAlarmDefinition(AlarmDefinitionInterop alarmDefinition, int? actionRepeatMinutes, string description, bool? enabled,
         string name)
      {
         var alarm = GetView<Vim.Alarm>(ViewConverter.ToMoRef(alarmDefinition.Id));
         var spec = new Vim.AlarmSpec
         {
            Name = name ?? alarm.Info.Name,
            Description = description ?? alarm.Info.Description,
            Enabled = enabled ?? alarm.Info.Enabled,
            ActionFrequency = actionRepeatMinutes * 60 ?? alarm.Info.ActionFrequency,
         };
         Call(() => alarm.ReconfigureAlarm(spec));
         // The view is fetched again after the change, so the returned object shows the settings
         // the server now holds.
         return new AlarmDefinitionImpl(Client, GetView<Vim.Alarm>(alarm.MoRef));
      }
   }
}
