// Stands in for the platform's web-services client library and the management server behind it: the server's alarm
// definitions and host profiles, read from the <alarm id name description enabled actionRepeatMinutes/> and
// <hostProfile id name description/> elements of a <server>. Alarms are changed, and profiles created from a host
// profile document (XML), under names that are not taken.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;
using System.Xml.Linq;

namespace EvteTo.Vim
{
   public partial class ServiceContent
   {
      public ManagedObjectReference AlarmManager { get; set; }

      public ManagedObjectReference HostProfileManager { get; set; }
   }

   public partial class AlarmManager : ViewBase
   {
      public AlarmManager(VimClient client, ManagedObjectReference moRef) : base(client, moRef)
      {
      }

      // The alarms defined on the entity; all alarms of the server when it is null.
      public ManagedObjectReference[] GetAlarm(ManagedObjectReference entity)
      {
         var server = Client.LoggedIn();
         lock (server)
         {
            return server.Alarms().Where(a => entity == null || entity.Equals(a.Info.Entity)).Select(a => a.MoRef).ToArray();
         }
      }
   }

   public partial class Alarm : ViewBase
   {
      public Alarm(VimClient client, ManagedObjectReference moRef) : base(client, moRef)
      {
      }

      public AlarmInfo Info { get; set; }

      // The spec replaces the alarm's settings.
      public void ReconfigureAlarm(AlarmSpec spec)
      {
         var server = Client.LoggedIn();
         Invoke<Alarm>(alarm =>
         {
            StandInServer.CheckNewName(spec.Name, server.Alarms().Where(a => a != alarm).Select(a => a.Info.Name));
            alarm.Info.Name = spec.Name;
            alarm.Info.Description = spec.Description;
            alarm.Info.Enabled = spec.Enabled;
            // Only the name, description, enabled flag and action frequency are taken from the
            // spec here, while the real reconfigure call replaces the alarm's whole specification,
            // including its expression, actions and settings.
            alarm.Info.ActionFrequency = spec.ActionFrequency;
         });
      }
   }

   public partial class AlarmSpec : DynamicData
   {
      public string Name { get; set; }
      public string Description { get; set; }
      public bool Enabled { get; set; }

      // Seconds between repeats of the alarm's actions; 0 does not repeat them.
      public int ActionFrequency { get; set; }
   }

   public partial class AlarmInfo : AlarmSpec
   {
      public ManagedObjectReference Entity { get; set; }
   }

   public partial class HostProfileManager : ViewBase
   {
      public HostProfileManager(VimClient client, ManagedObjectReference moRef) : base(client, moRef)
      {
      }

      public ManagedObjectReference[] Profile { get; set; }

      // A reference host, when given, must be a host of the server.
      public ManagedObjectReference CreateProfile(HostProfileSerializedHostProfileSpec createSpec)
      {
         var server = Client.LoggedIn();
         return Invoke<HostProfileManager, ManagedObjectReference>(manager =>
         {
            StandInServer.CheckNewName(createSpec.Name, server.Profiles().Select(p => p.Name));
            try
            {
               XDocument.Parse(createSpec.ProfileConfigString ?? "");
            }
            catch (XmlException e)
            {
               throw new VimFaultException("RuntimeFault", "The host profile document cannot be read: " + e.Message);
            }
            if (createSpec.ReferenceHost != null && !(server.Lookup(createSpec.ReferenceHost) is HostSystem))
            {
               throw new VimFaultException("InvalidArgument", $"The reference '{createSpec.ReferenceHost}' names no host.");
            }
            var created = server.Add(new HostProfile(null, new ManagedObjectReference("HostProfile", "hostprofile-" + server.NewId()))
            {
               Name = createSpec.Name, Description = createSpec.Annotation, ReferenceHost = createSpec.ReferenceHost, ProfileConfigString = createSpec.ProfileConfigString,
            });
            manager.Profile = manager.Profile.Append(created).ToArray();
            return created;
         });
      }
   }

   public partial class HostProfileSerializedHostProfileSpec : DynamicData
   {
      public string Name { get; set; }
      public string Annotation { get; set; }
      public string ProfileConfigString { get; set; }
      public ManagedObjectReference ReferenceHost { get; set; }
   }

   public partial class HostProfile : ViewBase
   {
      public HostProfile(VimClient client, ManagedObjectReference moRef) : base(client, moRef)
      {
      }

      public string Name { get; set; }
      public string Description { get; set; }
      public ManagedObjectReference ReferenceHost { get; set; }
      public string ProfileConfigString { get; set; }
   }

   public partial class StandInServer
   {
      private readonly ManagedObjectReference alarmManager = new ManagedObjectReference("AlarmManager", "AlarmManager");
      private readonly ManagedObjectReference hostProfileManager = new ManagedObjectReference("HostProfileManager", "HostProfileManager");

      private void AddAlarmsAndProfiles(XElement server)
      {
         Add(new AlarmManager(null, alarmManager));
         foreach (var a in server.Elements("alarm"))
         {
            Add(new Alarm(null, Ref("Alarm", Text(a, "id")))
            {
               // Every alarm read from the inventory is defined on the root folder, so GetAlarm
               // given any other entity finds none of these alarms, while real alarms can be
               // defined on any managed entity.
               Info = new AlarmInfo
               {
                  Name = Text(a, "name"), Description = Text(a, "description"), Enabled = Text(a, "enabled") != "false",
                  ActionFrequency = (int)Number(a, "actionRepeatMinutes") * 60, Entity = rootFolder,
               },
            });
         }
         Add(new HostProfileManager(null, hostProfileManager)
         {
            Profile = server.Elements("hostProfile").Select(p => Add(new HostProfile(null, Ref("HostProfile", Text(p, "id")))
            {
               // Each profile read from the inventory gets the fixed, empty document
               // "<hostProfile/>" and no reference host, unlike a real host profile, whose
               // document holds a configuration taken from a host.
               Name = Text(p, "name"), Description = Text(p, "description"), ProfileConfigString = "<hostProfile/>",
            })).ToArray(),
         });
      }

      internal IEnumerable<Alarm> Alarms() => objects.Values.OfType<Alarm>().ToList();

      internal IEnumerable<HostProfile> Profiles() => objects.Values.OfType<HostProfile>().ToList();

      // A name of 1 to 80 characters, not blank, that no other object of its kind has (in any case).
      internal static void CheckNewName(string name, IEnumerable<string> taken)
      {
         if (string.IsNullOrWhiteSpace(name) || name.Length > 80)
         {
            throw new VimFaultException("InvalidName", $"The name '{name}' is not valid: give 1 to 80 characters.");
         }
         if (taken.Contains(name, StringComparer.OrdinalIgnoreCase))
         {
            throw DuplicateName(name);
         }
      }
   }
}
