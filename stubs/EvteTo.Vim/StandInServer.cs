// Stands in for the platform's management server: an in-memory server read from an XML inventory file.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Xml.Linq;

namespace EvteTo.Vim
{
   public partial class StandInServer
   {
      private static readonly Dictionary<string, Dictionary<string, StandInServer>> Inventories =
         new Dictionary<string, Dictionary<string, StandInServer>>();

      private readonly Dictionary<ManagedObjectReference, ViewBase> objects = new Dictionary<ManagedObjectReference, ViewBase>();
      private readonly Sessions sessions = new Sessions();
      private readonly AboutInfo about;
      private readonly ManagedObjectReference licenseManager = new ManagedObjectReference("LicenseManager", "ha-license-manager");
      private int lastId = 1000;

      public string Address { get; }

      public string UserName { get; }

      public string Password { get; }

      // The thumbprint of the certificate the server presents.
      public string Thumbprint { get; }

      // The server at this address in the inventory file (EVTETO_VIM_INVENTORY, else inventory.xml beside this
      // library), or null. Each file is read once, so the servers keep their state for the life of the process.
      public static StandInServer Find(string address)
      {
         Servers().TryGetValue(address, out var found);
         return found;
      }

      // The servers of the inventory file, by address.
      internal static Dictionary<string, StandInServer> Servers()
      {
         string path = Environment.GetEnvironmentVariable("EVTETO_VIM_INVENTORY");
         if (string.IsNullOrEmpty(path))
         {
            path = Path.Combine(Path.GetDirectoryName(typeof(StandInServer).Assembly.Location), "inventory.xml");
         }
         path = Path.GetFullPath(path);
         lock (Inventories)
         {
            if (!Inventories.TryGetValue(path, out var servers))
            {
               servers = XDocument.Load(path).Root.Elements("server").Select(e => new StandInServer(e))
                  .ToDictionary(server => server.Address, StringComparer.OrdinalIgnoreCase);
               Inventories[path] = servers;
            }
            return servers;
         }
      }

      private StandInServer(XElement server)
      {
         Address = Text(server, "address");
         UserName = Text(server, "user");
         Password = Text(server, "password");
         Thumbprint = Text(server, "thumbprint");
         var a = server.Element("about");
         about = new AboutInfo { Name = Text(a, "name"), FullName = Text(a, "fullName"), Version = Text(a, "version"), Build = Text(a, "build"), ApiType = Text(a, "apiType") ?? "HostAgent" };
         ReadInventory(server);
         Add(new LicenseManager(null, licenseManager)
         {
            Licenses = server.Elements("license").Select(l => new LicenseManagerLicenseInfo
            {
               LicenseKey = Text(l, "key"),
               EditionKey = Text(l, "editionKey"),
               Name = Text(l, "name"),
               Properties = Properties(l),
            }).ToArray(),
            Evaluation = new LicenseManagerEvaluationInfo { Properties = Properties(server.Element("evaluation")) },
         });
         AddRecoveryServers(server);
         AddAlarmsAndProfiles(server);
         AddProvisioningManagers(server);
         ReadNfsExports(server);
         AddContentLibraries(server);
         AddCommandManagers(server);
         AddServiceObjects();
         foreach (var t in server.Elements("task"))
         {
            var entity = (ManagedEntity)objects.Values.First(o => o.MoRef.Value == Text(t, "entity"));
            AddTask(entity, new TaskInfo
            {
               Key = Text(t, "id"),
               State = Parse(Text(t, "state"), TaskInfoState.success),
               Error = Text(t, "error") == null ? null : new LocalizedMethodFault { FaultName = "SystemError", LocalizedMessage = Text(t, "error") },
            });
         }
      }

      private HostSystem NewHost(XElement h)
      {
         // Every host gets the server's own about information as its product, whereas hosts under
         // a real management server each report their own product, which differs from the
         // server's.
         return new HostSystem(null, new ManagedObjectReference("HostSystem", Text(h, "id")))
         {
            Name = Text(h, "name"),
            OverallStatus = Parse(Text(h, "status"), ManagedEntityStatus.green),
            Summary = new HostListSummary
            {
               Config = new HostConfigSummary { Product = about },
               Hardware = new HostHardwareSummary
               {
                  Vendor = Text(h, "vendor"),
                  Model = Text(h, "model"),
                  Uuid = Text(h, "uuid"),
                  MemorySize = (long)Number(h, "memoryMB") * 1024 * 1024,
                  CpuModel = Text(h, "cpuModel"),
                  NumCpuPkgs = (short)Number(h, "cpuPackages"),
                  NumCpuCores = (short)Number(h, "cpuCores"),
               },
            },
            Runtime = new HostRuntimeInfo
            {
               ConnectionState = Parse(Text(h, "connectionState"), HostSystemConnectionState.connected),
               InMaintenanceMode = Text(h, "maintenance") == "true",
               HealthSystemRuntime = new HealthSystemRuntime
               {
                  SystemHealthInfo = new HostSystemHealthInfo
                  {
                     NumericSensorInfo = h.Elements("sensor").Select(s => new HostNumericSensorInfo
                     {
                        Name = Text(s, "name"),
                        SensorType = Text(s, "type"),
                        HealthState = Health(s),
                        CurrentReading = (long)Number(s, "reading"),
                        UnitModifier = (int)Number(s, "unitModifier"),
                        BaseUnits = Text(s, "units"),
                     }).ToArray(),
                  },
                  HardwareStatusInfo = new HostHardwareStatusInfo
                  {
                     CpuStatusInfo = Elements(h, "cpu"),
                     MemoryStatusInfo = Elements(h, "memory"),
                     StorageStatusInfo = Elements(h, "storage"),
                  },
               },
            },
         };
      }

      private static Datastore NewDatastore(XElement d)
      {
         return new Datastore(null, new ManagedObjectReference("Datastore", Text(d, "id")))
         {
            Name = Text(d, "name"),
            OverallStatus = Parse(Text(d, "status"), ManagedEntityStatus.green),
            Summary = new DatastoreSummary
            {
               Type = Text(d, "type"),
               Capacity = Bytes(d, "capacityGB"),
               FreeSpace = Bytes(d, "freeGB"),
               Uncommitted = Bytes(d, "uncommittedGB"),
            },
            Info = new DatastoreInfo { Timestamp = Date(Text(d, "updated")) },
         };
      }

      private static VirtualMachine NewVm(XElement v)
      {
         var current = v.Descendants("snapshot").LastOrDefault();
         // ToolsInstallerMounted is always false here, while the real server reports whether the
         // tools installer is mounted in the VM.
         return new VirtualMachine(null, new ManagedObjectReference("VirtualMachine", Text(v, "id")))
         {
            Name = Text(v, "name"),
            OverallStatus = Parse(Text(v, "status"), ManagedEntityStatus.green),
            ConfigStatus = Parse(Text(v, "configStatus"), ManagedEntityStatus.green),
            GuestHeartbeatStatus = Parse(Text(v, "heartbeat"), ManagedEntityStatus.gray),
            Datastore = Names(v, "datastores").Select(id => new ManagedObjectReference("Datastore", id)).ToArray(),
            Config = new VirtualMachineConfigInfo
            {
               GuestFullName = Text(v, "guestOS"),
               Uuid = Text(v, "uuid"),
               Template = Text(v, "template") == "true",
               Hardware = new VirtualHardware { NumCPU = (int)Number(v, "cpus"), NumCoresPerSocket = (int)Number(v, "coresPerSocket"), MemoryMB = (int)Number(v, "memoryMB") },
            },
            Guest = new GuestInfo { ToolsVersionStatus2 = Text(v, "tools"), ToolsRunningStatus = Text(v, "toolsRunning") },
            Runtime = new VirtualMachineRuntimeInfo { PowerState = Parse(Text(v, "power"), VirtualMachinePowerState.poweredOff), ToolsInstallerMounted = false, Question = Question(v.Element("question")) },
            Snapshot = current == null ? null : new VirtualMachineSnapshotInfo
            {
               CurrentSnapshot = new ManagedObjectReference("VirtualMachineSnapshot", Text(current, "id")),
               RootSnapshotList = Snapshots(v),
            },
         };
      }

      internal ServiceContent ServiceContent() => new ServiceContent { About = about, RootFolder = rootFolder, LicenseManager = licenseManager,
         ExtensionManager = extensionManager, SessionManager = sessionManager, CustomizationSpecManager = customizationSpecManager,
         StorageResourceManager = storageResourceManager, AlarmManager = alarmManager, HostProfileManager = hostProfileManager,
         ContentLibraryManager = contentLibraryManager };

      internal UserSession Login(string userName, string password)
      {
         CheckLogin(userName, password);
         return sessions.Start(userName);
      }

      // The user and password of this server's inventory.
      internal void CheckLogin(string userName, string password)
      {
         // Only the one user name and password read from this server's inventory element are
         // accepted; the real server checks users against its configured identity sources and can
         // accept many accounts.
         if (userName != UserName || password != Password)
         {
            throw new VimFaultException("InvalidLogin", "Cannot complete login due to an incorrect user name or password.");
         }
      }

      internal void Logout(string key) => sessions.End(key);

      internal bool HasSession(string key) => sessions.Find(key) != null;

      // The objects of the type, all of them or those under the begin entity.
      internal IEnumerable<ManagedObjectReference> References(Type viewType, ManagedObjectReference beginEntity)
      {
         lock (this)
         {
            var candidates = beginEntity == null ? objects.Keys : Descendants(beginEntity);
            return candidates.Where(moRef => viewType.IsInstanceOfType(objects[moRef])).ToList();
         }
      }

      // A copy of the object as it is now, for the client.
      internal ViewBase Fetch(ManagedObjectReference moRef, VimClient client)
      {
         lock (this)
         {
            var view = (ViewBase)DynamicData.Copy(Lookup(moRef));
            view.Client = client;
            if (view is SessionManager manager)
            {
               manager.CurrentSession = (UserSession)DynamicData.Copy(sessions.Find(client.SessionSecret));
            }
            return view;
         }
      }

      internal TResult Invoke<TResult>(ManagedObjectReference moRef, Func<ViewBase, TResult> work)
      {
         lock (this)
         {
            return work(Lookup(moRef));
         }
      }

      // Runs the work as a task of the entity and records it among the entity's recent tasks; a fault
      // fails the task instead of the call.
      internal ManagedObjectReference RunTask(ManagedObjectReference moRef, string name, Func<ViewBase, object> work)
      {
         lock (this)
         {
            var entity = (ManagedEntity)Lookup(moRef);
            var info = new TaskInfo { Key = $"haTask-{moRef.Value}-{name}-{NewId()}" };
            // Unlike the real server, which hands back the task reference while the work may still
            // be queued or running and lets clients poll its state, the work here runs at once
            // inside the lock, so the task is already in success or error when its reference is
            // returned.
            try
            {
               info.Result = work(entity);
               info.State = TaskInfoState.success;
            }
            catch (VimFaultException fault)
            {
               info.State = TaskInfoState.error;
               info.Error = new LocalizedMethodFault { FaultName = fault.FaultName, LocalizedMessage = fault.Message };
            }
            return AddTask(entity, info);
         }
      }

      internal int NewId() => ++lastId;

      private ManagedObjectReference AddTask(ManagedEntity entity, TaskInfo info)
      {
         info.Task = new ManagedObjectReference("Task", info.Key);
         Add(new Task(null, info.Task) { Info = info });
         entity.RecentTask = entity.RecentTask.Concat(new[] { info.Task }).ToArray();
         return info.Task;
      }

      internal ViewBase Lookup(ManagedObjectReference moRef)
      {
         if (moRef == null || !objects.TryGetValue(moRef, out var found))
         {
            throw new VimFaultException("ManagedObjectNotFound", $"The object '{moRef}' has already been deleted or has not been completely created.");
         }
         return found;
      }

      internal ManagedObjectReference Add(ViewBase view)
      {
         objects[view.MoRef] = view;
         return view.MoRef;
      }

      private static VimFaultException DuplicateName(string name) => new VimFaultException("DuplicateName", $"The name '{name}' already exists.");

      private static VirtualMachineSnapshotTree[] Snapshots(XElement parent) =>
         parent.Elements("snapshot").Select(s => new VirtualMachineSnapshotTree
         {
            Snapshot = new ManagedObjectReference("VirtualMachineSnapshot", Text(s, "id")),
            Name = Text(s, "name"),
            CreateTime = Date(Text(s, "created")).Value,
            ChildSnapshotList = Snapshots(s),
         }).ToArray();

      private static HostHardwareElementInfo[] Elements(XElement host, string kind) =>
         host.Elements("hardware").Where(e => Text(e, "kind") == kind)
            .Select(e => new HostHardwareElementInfo { Name = Text(e, "name"), Status = Health(e) }).ToArray();

      private static ElementDescription Health(XElement e)
      {
         string key = Text(e, "health") ?? "unknown";
         return new ElementDescription { Label = char.ToUpper(key[0]) + key.Substring(1), Summary = Text(e, "summary") };
      }

      // <property key="..." value="..."/>, typed as a date when type="dateTime".
      private static KeyAnyValue[] Properties(XElement e) =>
         e == null ? new KeyAnyValue[0] : e.Elements("property").Select(p => new KeyAnyValue
         {
            Key = Text(p, "key"),
            Value = Text(p, "type") == "dateTime" ? (object)Date(Text(p, "value")).Value : Text(p, "value"),
         }).ToArray();

      internal static string Text(XElement e, string name) => (string)e?.Attribute(name);

      private static double Number(XElement e, string name) => double.Parse(Text(e, name) ?? "0", CultureInfo.InvariantCulture);

      // A whole number, or null when the element does not give it.
      internal static int? Int(XElement e, string name) => Text(e, name) is string text ? int.Parse(text) : (int?)null;

      // A list separated by spaces ("host-11 host-12"); empty when not given.
      private static string[] Names(XElement e, string name) => (Text(e, name) ?? "").Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);

      private static long Bytes(XElement e, string name) => (long)(Number(e, name) * 1024 * 1024 * 1024);

      internal static DateTime? Date(string text) =>
         text == null ? (DateTime?)null : DateTime.Parse(text, CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal | DateTimeStyles.AssumeUniversal);

      private static T Parse<T>(string text, T otherwise) where T : struct => text == null ? otherwise : (T)Enum.Parse(typeof(T), text);
   }
}
