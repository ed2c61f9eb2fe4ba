// Stands in for the platform's web-services client library and the management server behind it: a host's
// configuration managers (its services, date and time with the NTP servers, advanced options with the syslog
// endpoints, the automatic start and stop of its VMs; a change needs the host connected, see HostManager) and its
// hardware (system record, PCI devices, the certificate it presents to direct connections), read from the elements
// inside a <host> of the inventory.
using System;
using System.Linq;
using System.Xml.Linq;

namespace EvteTo.Vim
{
   public partial class HostSystem
   {
      public HostHardwareInfo Hardware { get; set; }

      public HostCertificateInfo Certificate { get; set; }
   }

   public partial class HostConfigManager : DynamicData
   {
      public ManagedObjectReference ServiceSystem { get; set; }
      public ManagedObjectReference DateTimeSystem { get; set; }
      public ManagedObjectReference AdvancedOption { get; set; }
      public ManagedObjectReference AutoStartManager { get; set; }
   }

   public partial class HostServiceSystem : HostManager
   {
      public HostServiceSystem(VimClient client, ManagedObjectReference moRef) : base(client, moRef)
      {
      }

      public HostServiceInfo ServiceInfo { get; set; }

      /// <summary>
      /// This stub offers only starting and stopping a service. The platform's HostServiceSystem
      /// also has RestartService, UninstallService, UpdateServicePolicy and RefreshServices, which
      /// this stub cannot do.
      /// </summary>
      public void StartService(string id) => Change<HostServiceSystem>(system => system.Service(id).Running = true);

      // A service the host requires keeps running.
      public void StopService(string id) => Change<HostServiceSystem>(system =>
      {
         var service = system.Service(id);
         if (service.Required)
         {
            throw new VimFaultException("InvalidState", $"The service '{service.Label}' is required by the host and cannot be stopped.");
         }
         service.Running = false;
      });

      private HostService Service(string id) =>
         ServiceInfo.Service.FirstOrDefault(s => s.Key == id) ?? throw new VimFaultException("NotFound", $"The host has no service '{id}'.");
   }

   public partial class HostServiceInfo : DynamicData
   {
      public HostService[] Service { get; set; }
   }

   public partial class HostService : DynamicData
   {
      public string Key { get; set; }
      public string Label { get; set; }
      public bool Required { get; set; }
      public bool Running { get; set; }
   }

   public partial class HostDateTimeSystem : HostManager
   {
      public HostDateTimeSystem(VimClient client, ManagedObjectReference moRef) : base(client, moRef)
      {
      }

      /// <summary>
      /// Unlike the platform's HostDateTimeSystem, which changes the NTP servers through
      /// UpdateDateTimeConfig, this stub only holds the servers read from the inventory and has no
      /// call that changes them.
      /// </summary>
      public HostDateTimeInfo DateTimeInfo { get; set; }
   }

   public partial class HostDateTimeInfo : DynamicData
   {
      public HostNtpConfig NtpConfig { get; set; }
   }

   public partial class HostNtpConfig : DynamicData
   {
      public string[] Server { get; set; }
   }

   // The host's advanced options, such as Syslog.global.logHost.
   public partial class OptionManager : HostManager
   {
      public OptionManager(VimClient client, ManagedObjectReference moRef) : base(client, moRef)
      {
      }

      public KeyAnyValue[] Setting { get; set; }

      // Each option must be one the host has.
      public void UpdateOptions(KeyAnyValue[] changedValue) => Change<OptionManager>(manager =>
      {
         foreach (var change in changedValue)
         {
            (manager.Setting.FirstOrDefault(o => o.Key == change.Key)
               ?? throw new VimFaultException("InvalidName", $"The host has no option '{change.Key}'.")).Value = change.Value;
         }
      });
   }

   public partial class HostAutoStartManager : HostManager
   {
      public HostAutoStartManager(VimClient client, ManagedObjectReference moRef) : base(client, moRef)
      {
      }

      public HostAutoStartManagerConfig Config { get; set; }

      // The power info of each VM of the spec replaces the VM's own; a VM given a start order takes that place in the
      // sequence and the orders of the others follow it, numbered from 1.
      public void ReconfigureAutostart(HostAutoStartManagerConfig spec) => Change<HostAutoStartManager>(manager =>
      {
         foreach (var info in spec.PowerInfo ?? new AutoStartPowerInfo[0])
         {
            if (!manager.host.MoRef.Equals(manager.server.HostOfVm(info.Key)))
            {
               throw new VimFaultException("InvalidArgument", $"The virtual machine '{info.Key}' does not run on this host.");
            }
            var others = manager.Config.PowerInfo.Where(p => !p.Key.Equals(info.Key)).ToList();
            var ordered = others.Where(p => p.StartOrder > 0).OrderBy(p => p.StartOrder).ToList();
            if (info.StartOrder > 0)
            {
               ordered.Insert(Math.Min(info.StartOrder - 1, ordered.Count), info);
            }
            for (int i = 0; i < ordered.Count; i++)
            {
               ordered[i].StartOrder = i + 1;
            }
            manager.Config.PowerInfo = others.Append(info).ToArray();
         }
      });
   }

   public partial class HostAutoStartManagerConfig : DynamicData
   {
      public AutoStartDefaults Defaults { get; set; }
      public AutoStartPowerInfo[] PowerInfo { get; set; }
   }

   public partial class AutoStartDefaults : DynamicData
   {
      public int StartDelay { get; set; }
      public int StopDelay { get; set; }
      public string StopAction { get; set; }
      public bool WaitForHeartbeat { get; set; }
   }

   // A VM's own settings: -1 and "systemDefault" take the host's default; a start order of -1 is none.
   public partial class AutoStartPowerInfo : DynamicData
   {
      public ManagedObjectReference Key { get; set; }
      public int StartOrder { get; set; }
      public int StartDelay { get; set; }
      public string WaitForHeartbeat { get; set; }
      public string StartAction { get; set; }
      public int StopDelay { get; set; }
      public string StopAction { get; set; }
   }

   public partial class HostHardwareInfo : DynamicData
   {
      public HostSystemInfo SystemInfo { get; set; }
      public HostBIOSInfo BiosInfo { get; set; }
      public HostPciDevice[] PciDevice { get; set; }
   }

   public partial class HostSystemInfo : DynamicData
   {
      public string SerialNumber { get; set; }
   }

   public partial class HostBIOSInfo : DynamicData
   {
      public string BiosVersion { get; set; }
   }

   // ClassId holds the PCI class in its high byte and the subclass in its low byte.
   public partial class HostPciDevice : DynamicData
   {
      public string Id { get; set; }
      public short ClassId { get; set; }
      public string VendorName { get; set; }
      public string DeviceName { get; set; }
   }

   public partial class HostCertificateInfo : DynamicData
   {
      public string Thumbprint { get; set; }
      public string Subject { get; set; }
      public bool Revoked { get; set; }
   }

   public partial class StandInServer
   {
      // <service key label required running/>, <ntpServer name/>, <syslog logHost/>, <autoStart startDelay stopDelay
      // stopAction waitForHeartbeat/> with <startPolicy vm .../> inside, <system serialNumber biosVersion/>,
      // <pci id class vendor device/> and <certificate thumbprint subject revoked/>.
      private HostSystem ReadHostSettings(HostSystem host, XElement h)
      {
         string id = host.MoRef.Value;
         var start = h.Element("autoStart");
         var managers = host.ConfigManager;
         managers.ServiceSystem = AddManager(host, new HostServiceSystem(null, Ref("HostServiceSystem", "serviceSystem-" + id))
         {
            ServiceInfo = new HostServiceInfo
            {
               Service = h.Elements("service").Select(s => new HostService
               {
                  Key = Text(s, "key"), Label = Text(s, "label"), Required = Text(s, "required") == "true", Running = Text(s, "running") == "true",
               }).ToArray(),
            },
         });
         managers.DateTimeSystem = AddManager(host, new HostDateTimeSystem(null, Ref("HostDateTimeSystem", "dateTimeSystem-" + id))
         {
            DateTimeInfo = new HostDateTimeInfo { NtpConfig = new HostNtpConfig { Server = h.Elements("ntpServer").Select(s => Text(s, "name")).ToArray() } },
         });
         managers.AdvancedOption = AddManager(host, new OptionManager(null, Ref("OptionManager", "options-" + id))
         {
            Setting = new[] { new KeyAnyValue { Key = "Syslog.global.logHost", Value = Text(h.Element("syslog"), "logHost") ?? "" } },
         });
         managers.AutoStartManager = AddManager(host, new HostAutoStartManager(null, Ref("HostAutoStartManager", "autoStart-" + id))
         {
            Config = new HostAutoStartManagerConfig
            {
               Defaults = new AutoStartDefaults
               {
                  StartDelay = (int)Number(start, "startDelay"), StopDelay = (int)Number(start, "stopDelay"),
                  StopAction = Text(start, "stopAction") ?? "powerOff", WaitForHeartbeat = Text(start, "waitForHeartbeat") == "true",
               },
               PowerInfo = (start?.Elements("startPolicy") ?? Enumerable.Empty<XElement>()).Select(p => new AutoStartPowerInfo
               {
                  Key = Ref("VirtualMachine", Text(p, "vm")),
                  StartOrder = Int(p, "startOrder") ?? -1,
                  StartDelay = Int(p, "startDelay") ?? -1,
                  StopDelay = Int(p, "stopDelay") ?? -1,
                  StartAction = Text(p, "startAction") ?? "none",
                  StopAction = Text(p, "stopAction") ?? "systemDefault",
                  WaitForHeartbeat = Text(p, "waitForHeartbeat") ?? "systemDefault",
               }).ToArray(),
            },
         });
         host.Hardware = new HostHardwareInfo
         {
            SystemInfo = new HostSystemInfo { SerialNumber = Text(h.Element("system"), "serialNumber") },
            BiosInfo = new HostBIOSInfo { BiosVersion = Text(h.Element("system"), "biosVersion") },
            PciDevice = h.Elements("pci").Select(p => new HostPciDevice
            {
               Id = Text(p, "id"), ClassId = Convert.ToInt16(Text(p, "class"), 16), VendorName = Text(p, "vendor"), DeviceName = Text(p, "device"),
            }).ToArray(),
         };
         var certificate = h.Element("certificate");
         host.Certificate = certificate == null ? null : new HostCertificateInfo
         {
            Thumbprint = Text(certificate, "thumbprint"), Subject = Text(certificate, "subject") ?? host.Name, Revoked = Text(certificate, "revoked") == "true",
         };
         return host;
      }

      internal ManagedObjectReference HostOfVm(ManagedObjectReference vm) => ((VirtualMachine)Lookup(vm)).Runtime.Host;
   }
}
