/*
 * Creates VMs from parameters, templates, other VMs, registered files and content library items,
 * and lists pending VM questions, customization specs and snapshots. The creation methods share
 * one path: Place picks folder, pool and host, DiskDatastores picks datastores for new disks (for
 * clones only when a datastore is given), a spec is built, and Run starts the task. Cluster
 * settings and datastore-cluster rules come back as actions combined with +. Run calls them with
 * the new VM's reference once the task ends. An invalid cluster setting throws before any task
 * starts.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using EvteTo.VimAutomation.Sdk.Types.V1.ErrorHandling.VimException;
using EvteTo.VimAutomation.Sdk.Util10.ErrorHandling;
using EvteTo.VimAutomation.ViCore.Cmdlets.Commands;
using EvteTo.VimAutomation.ViCore.Impl.V1.OSCustomization;
using EvteTo.VimAutomation.ViCore.Impl.V1.Task;
using EvteTo.VimAutomation.ViCore.Impl.V1.VM;
using EvteTo.VimAutomation.ViCore.Interop.V1;
using EvteTo.VimAutomation.ViCore.Interop.V1.ContentLibrary;
using EvteTo.VimAutomation.ViCore.Interop.V1.DatastoreManagement;
using EvteTo.VimAutomation.ViCore.Interop.V1.Host.Networking;
using EvteTo.VimAutomation.ViCore.Interop.V1.Inventory;
using EvteTo.VimAutomation.ViCore.Interop.V1.OSCustomization;
using EvteTo.VimAutomation.ViCore.Interop.V1.Service;
using EvteTo.VimAutomation.ViCore.Interop.V1.Service.Parameters;
using EvteTo.VimAutomation.ViCore.Interop.V1.Task;
using EvteTo.VimAutomation.ViCore.Interop.V1.VM;
using EvteTo.VimAutomation.ViCore.Types.V1;
using EvteTo.VimAutomation.ViCore.Types.V1.Cluster;
using EvteTo.VimAutomation.ViCore.Types.V1.ErrorHandling;
using EvteTo.VimAutomation.ViCore.Types.V1.VirtualDevice;
using EvteTo.VimAutomation.ViCore.Types.V1.VM;
using ErrorCategory = EvteTo.VimAutomation.Sdk.Types.V1.ErrorHandling.VimException.ErrorCategory;
using MoRef = EvteTo.Vim.ManagedObjectReference;

namespace EvteTo.VimAutomation.ViCore.Impl.V1.Service
{
   internal partial class VmServiceImpl : VimServiceBase, VmService
   {
      /// <summary>
      /// Translate the module's enum values into the strings the API takes for swap placement and
      /// HA isolation response.
      /// </summary>
      private static readonly Dictionary<VMSwapfilePolicy, string> SwapPlacements = new Dictionary<VMSwapfilePolicy, string>
      {
         [VMSwapfilePolicy.WithVM] = "vmDirectory",
         [VMSwapfilePolicy.InHostDatastore] = "hostLocal",
         [VMSwapfilePolicy.Inherit] = "inherit",
      };

      private static readonly Dictionary<HAIsolationResponse, string> IsolationResponses = new Dictionary<HAIsolationResponse, string>
      {
         [HAIsolationResponse.AsSpecifiedByCluster] = "clusterIsolationResponse",
         [HAIsolationResponse.PowerOff] = "powerOff",
         [HAIsolationResponse.DoNothing] = "none",
         [HAIsolationResponse.Shutdown] = "shutdown",
      };

      public VmServiceImpl(VIAutomation client) : base(client)
      {
      }

      public IEnumerable<VMQuestionInterop> GetVMQuestion(IEnumerable<VirtualMachineInterop> vm)
      {
         // A null vm means every VM. The method is an iterator, so nothing is read until it is
         // enumerated, and VMs with no pending question yield nothing.
         foreach (var machine in vm ?? Find<VirtualMachineInterop>(typeof(Vim.VirtualMachine), null, null, null, true))
         {
            var question = ((Vim.VirtualMachine)GetView(machine)).Runtime.Question;
            if (question != null)
            {
               yield return new VMQuestionImpl(machine, question);
            }
         }
      }

      public IEnumerable<OSCustomizationSpecInterop> GetOSCustomizationSpec(string[] name)
      {
         // Specs are read from the server's customization spec manager and filtered by name.
         var manager = GetView<Vim.CustomizationSpecManager>(Client.VimClient.ServiceContent.CustomizationSpecManager);
         return Named(manager.Info.Select(info => (OSCustomizationSpecInterop)new OSCustomizationSpecImpl(Client, info)), name);
      }

      public IEnumerable<SnapshotInterop> GetSnapshot(string[] name)
      {
         // The snapshot trees of every VM are gathered together and then filtered by name.
         var trees = FindViews(typeof(Vim.VirtualMachine), null).SelectMany(vm => Snapshots(((Vim.VirtualMachine)vm).Snapshot?.RootSnapshotList));
         return Named(trees.Select(tree => (SnapshotInterop)new SnapshotImpl(Client, tree)), name);
      }

      /// <summary>
      /// The new VM's devices: a SCSI controller for its disks (new ones of the sizes, then those of the paths), a CD and a
      /// floppy drive, and an adapter on each network or port group.
      /// </summary>
      public TaskInterop NewVM(NewVmParameters request)
      {
         // No datastore is passed, so a host that is not given is the first usable one of the
         // compute resource.
         var target = Place(request.ResourceContainer, request.Host, request.Location, null);
         // Either action may be null. Null + action gives the action and null + null gives null,
         // so Run only has to wait when some setting follows.
         var then = ClusterSettings(target, request.HaRestartPriority, request.HaIsolationResponse, request.DrsAutomationLevel)
            + StorageRules(request.Datastore, request.Options, request.Name);
         var sizes = request.DiskSizes ?? new long[0];
         var paths = request.DiskPaths ?? new string[0];
         // One datastore per sized disk, indexed like sizes; disks attached from paths get none.
         var place = DiskDatastores(request.Datastore, target.Host, request.Options, sizes.Length);
         var changes = new List<Vim.VirtualDeviceConfigSpec>();
         if (sizes.Length + paths.Length > 0)
         {
            // A controller is added only when the VM gets at least one disk.
            changes.Add(Added(new Vim.ParaVirtualSCSIController()));
         }
         changes.AddRange(sizes.Select((size, i) => new Vim.VirtualDeviceConfigSpec
         {
            Operation = Vim.VirtualDeviceConfigSpecOperation.add,
            FileOperation = Vim.VirtualDeviceConfigSpecFileOperation.create,
            Device = new Vim.VirtualDisk { CapacityInKB = size * 1024, Backing = DiskBacking($"[{place.Disks[i].Name}]", request.DiskStorageFormat) },
         }));
         // Existing disk files are attached with no file operation and no storage format.
         changes.AddRange(paths.Select(path => Added(new Vim.VirtualDisk { Backing = DiskBacking(path, null) })));
         // The CD and the floppy share this connect info, which lets the guest control their
         // connection.
         var connectable = new Vim.VirtualDeviceConnectInfo { AllowGuestControl = true };
         if (request.HasCD)
         {
            changes.Add(Added(new Vim.VirtualCdrom { Connectable = connectable }));
         }
         if (request.HasFloppy)
         {
            changes.Add(Added(new Vim.VirtualFloppy { Connectable = connectable }));
         }
         var devices = (VirtualDeviceServiceImpl)Client.VirtualDeviceService;
         // Adapters for named networks come first, then those for port groups; each becomes an
         // e1000 card.
         var backings = (request.Networks ?? new string[0]).Select(network => devices.NetworkBacking(target.Pool, request.Name, network))
            .Concat((request.Portgroup ?? new VirtualPortGroupBaseInterop[0]).Select(portGroup => devices.PortGroupBacking(target.Pool, request.Name, portGroup)));
         changes.AddRange(backings.Select(backing => Added(VirtualDeviceServiceImpl.NewCard(backing, null, true, false, VirtualNetworkAdapterType.e1000))));
         var config = new Vim.VirtualMachineConfigSpec
         {
            Name = request.Name,
            GuestId = request.GuestId,
            AlternateGuestName = request.AlternateGuestName,
            NumCPUs = request.CpuCount,
            MemoryMB = request.MemorySize,
            Annotation = request.Description,
            Files = new Vim.VirtualMachineFileInfo { VmPathName = $"[{place.Vm.Name}]" },
            SwapPlacement = request.VMSwapfilePolicy == null ? null : SwapPlacements[request.VMSwapfilePolicy.Value],
            Version = request.VMVersion == null ? null : $"vmx-{(int)request.VMVersion:00}",
            DeviceChange = changes.ToArray(),
         };
         var folder = (Vim.Folder)GetView(target.Folder);
         return Run(() => folder.CreateVM_Task(config, target.Pool, target.Host), request.IsRequestedAsync, then);
      }

      public TaskInterop NewVM(TemplateInterop template, VMHostInterop host, string name, VIContainerInterop container, FolderInterop folder,
         StorageResourceInterop datastore, VirtualDiskStorageFormat? diskStorageFormat, OSCustomizationSpecInterop customization, bool allowNested,
         bool runAsync, string description, HARestartPriority? haRestartPriority, HAIsolationResponse? haIsolationResponse,
         DrsAutomationLevel? drsAutomationLevel, AdvancedOption[] advancedOption)
      {
         var source = (Vim.VirtualMachine)GetView(template);
         // With no datastore given, the template's first datastore limits which host may be
         // chosen, so that the host mounts its files.
         var target = Place(container, host, folder, datastore == null ? source.Datastore.First() : null);
         return Clone(source, name, description, target, datastore, diskStorageFormat, customization, null, runAsync, advancedOption,
            ClusterSettings(target, haRestartPriority, haIsolationResponse, drsAutomationLevel));
      }

      public TaskInterop CloneVm(string name, string description, VMHostInterop host, VIContainerInterop container, FolderInterop folder,
         StorageResourceInterop datastore, VirtualDiskStorageFormat? diskStorageFormat, OSCustomizationSpecInterop customization, bool runAsync,
         VirtualMachineInterop vm, AdvancedOption[] advancedOption, bool linkedClone, Snapshot referenceSnapshot)
      {
         var source = (Vim.VirtualMachine)GetView(vm);
         // A linked clone is based on the reference snapshot; cloning sets no cluster settings.
         return Clone(source, name, description, Place(container, host, folder, datastore == null ? source.Datastore.First() : null), datastore,
            diskStorageFormat, customization, linkedClone ? ViewConverter.ToMoRef(referenceSnapshot.Id) : null, runAsync, advancedOption, null);
      }

      /// <summary>
      /// The registered VM takes the description as its notes.
      /// </summary>
      public TaskInterop RegisterVM(string vmFilePath, string name, string description, FolderInterop folder, VIContainerInterop container,
         VMHostInterop host, HARestartPriority? haRestartPriority, HAIsolationResponse? haIsolationResponse,
         DrsAutomationLevel? drsAutomationLevel, bool runAsync)
      {
         // The datastore is the one whose bracketed name starts the path. With none found, no
         // mount limit applies to the host choice.
         var file = FindViews(typeof(Vim.Datastore), null).FirstOrDefault(datastore => vmFilePath.StartsWith($"[{datastore.Name}]"));
         var target = Place(container, host, folder, file?.MoRef);
         var then = ClusterSettings(target, haRestartPriority, haIsolationResponse, drsAutomationLevel);
         if (description != null)
         {
            // The notes are set by a reconfigure task after registration, which is waited for. A
            // non-null action also makes Run wait for the register task.
            then += vm => Call(() => Client.VimClient.WaitForTask(new Vim.VirtualMachine(Client.VimClient, vm)
               .ReconfigVM_Task(new Vim.VirtualMachineConfigSpec { Annotation = description })));
         }
         var folderView = (Vim.Folder)GetView(target.Folder);
         // Registered as a VM, not as a template, into the target pool and host.
         return Run(() => folderView.RegisterVM_Task(vmFilePath, name, false, target.Pool, target.Host), runAsync, then);
      }

      /// <summary>
      /// An ovf or VM template item deploys as a clone of the VM template it carries; other items carry none.
      /// </summary>
      public TaskInterop DeployContentLibraryTemplate(ContentLibraryItemInterop item, VMHostInterop host, string name, VIContainerInterop container,
         FolderInterop folder, StorageResourceInterop datastore, VirtualDiskStorageFormat? diskStorageFormat, bool runAsync,
         HARestartPriority? haRestartPriority, HAIsolationResponse? haIsolationResponse, DrsAutomationLevel? drsAutomationLevel, Type resultType)
      {
         var template = GetView<Vim.ContentLibraryItem>(ViewConverter.ToMoRef(item.Id)).Template;
         if (template == null)
         {
            // An item whose Template is null cannot be deployed and raises an invalid-argument
            // error.
            throw Util10.ExceptionHelper.NewInvalidArgument("Core_VmService_DeployContentLibraryTemplate_NoTemplate", "ContentLibraryItem", item.Name);
         }
         var source = (Vim.VirtualMachine)GetView(template);
         var target = Place(container, host, folder, datastore == null ? source.Datastore.First() : null);
         // The clone gets no description, customization, linked snapshot or advanced options.
         return Clone(source, name, null, target, datastore, diskStorageFormat, null, null, runAsync, null,
            ClusterSettings(target, haRestartPriority, haIsolationResponse, drsAutomationLevel));
      }

      /// <summary>
      /// A customization must be for the family of the source's guest (Windows or Linux). Each disk goes where
      /// DiskDatastores says (else with the VM), in the format given (else its own); a linked clone's disks are children of
      /// those of its snapshot.
      /// </summary>
      private TaskInterop Clone(Vim.VirtualMachine source, string name, string description, Target target, StorageResourceInterop datastore,
         VirtualDiskStorageFormat? diskStorageFormat, OSCustomizationSpecInterop customization, MoRef linkedSnapshot, bool runAsync,
         AdvancedOption[] options, Action<MoRef> then)
      {
         // A Windows source needs a customization whose OSType is exactly "Windows"; any other
         // source needs one with a different OSType.
         if (customization != null && IsWindows(source) != (customization.OSType == "Windows"))
         {
            throw Util10.ExceptionHelper.NewInvalidArgument("ViCore_VmServiceImpl_TryValidateCustomization", customization, customization.Name,
               customization.OSType, source.Name);
         }
         var disks = source.Config.Hardware.Device.OfType<Vim.VirtualDisk>().ToList();
         // With no datastore, place stays default and Vm and Disks are null, so the relocate spec
         // names no datastore. The source disks' labels let disk rules match them.
         var place = datastore == null ? default : DiskDatastores(datastore, target.Host, options, disks.Count, disks.Select(disk => disk.DeviceInfo.Label).ToArray());
         var spec = new Vim.VirtualMachineCloneSpec
         {
            Location = new Vim.VirtualMachineRelocateSpec
            {
               Pool = target.Pool,
               Host = target.Host,
               Datastore = place.Vm?.MoRef,
               DiskMoveType = linkedSnapshot == null ? null : "createNewChildDiskBacking",
               Disk = disks.Select((disk, i) => new Vim.VirtualMachineRelocateSpecDiskLocator
               {
                  DiskId = disk.Key,
                  Datastore = place.Disks?[i].MoRef,
                  DiskBackingInfo = diskStorageFormat == null ? null : DiskBacking(null, diskStorageFormat),
               }).ToArray(),
            },
            Customization = customization == null ? null : CustomizationSpec(customization.Name),
            Snapshot = linkedSnapshot,
            Config = new Vim.VirtualMachineConfigSpec { Annotation = description },
         };
         // The storage rules are named after the clone's new name.
         return Run(() => source.CloneVM_Task(target.Folder, name, spec), runAsync, then + StorageRules(datastore, options, name));
      }

      private static Vim.VirtualDeviceConfigSpec Added(Vim.VirtualDevice device)
      {
         return new Vim.VirtualDeviceConfigSpec { Operation = Vim.VirtualDeviceConfigSpecOperation.add, Device = device };
      }

      private static Vim.VirtualDiskFlatVer2BackingInfo DiskBacking(string fileName, VirtualDiskStorageFormat? format)
      {
         return new Vim.VirtualDiskFlatVer2BackingInfo
         {
            FileName = fileName,
            DiskMode = "persistent",
            ThinProvisioned = format == null ? (bool?)null : format == VirtualDiskStorageFormat.Thin,
            EagerlyScrub = format == null ? (bool?)null : format == VirtualDiskStorageFormat.EagerZeroedThick,
         };
      }

      /// <summary>
      /// Starts the task; unless it runs asynchronously, or settings follow it, waits for it, with its failure as the
      /// module's error, and gives the new VM the settings.
      /// </summary>
      private TaskInterop Run(Func<MoRef> start, bool runAsync, Action<MoRef> then)
      {
         // The task reference comes back through Call.
         var task = Call(start);
         if (!runAsync || then != null)
         {
            // The task's result is taken as the new VM's reference, which the follow-up settings
            // need.
            var vm = (MoRef)Call(() => Client.VimClient.WaitForTask(task));
            then?.Invoke(vm);
         }
         // Both paths return the task; an asynchronous run with no follow-up returns without
         // waiting.
         return new TaskImpl(Client, task);
      }

      private sealed class Target
      {
         /// <summary>
         /// Folder, pool and host the creation task is given; Resource is the compute resource
         /// whose hosts may run the VM.
         /// </summary>
         internal MoRef Folder;
         internal MoRef Pool;
         internal MoRef Host;
         internal Vim.ComputeResource Resource;
      }

      /// <summary>
      /// The pool of the container (a host's or cluster's root pool), the host (given, else the first connected one of
      /// the pool's compute resource that mounts the datastore, if any), and the folder (given, else the datacenter's VM
      /// folder).
      /// </summary>
      private Target Place(VIContainerInterop container, VMHostInterop host, FolderInterop folder, MoRef mounted)
      {
         var view = GetView(container);
         // A host container maps to its parent compute resource's root pool, and a compute
         // resource maps to its own root pool. Any other container is taken as a pool itself.
         var pool = view is Vim.HostSystem ? ((Vim.ComputeResource)GetView(view.Parent)).ResourcePool
            : view is Vim.ComputeResource resource ? resource.ResourcePool : view.MoRef;
         var ancestors = Ancestors(pool).Select(GetView).ToList();
         // The compute resource is the first one among the pool's ancestors.
         var target = new Target { Pool = pool, Resource = ancestors.OfType<Vim.ComputeResource>().First() };
         // A host container wins over the host argument.
         target.Host = view is Vim.HostSystem ? view.MoRef : host == null ? null : ViewConverter.ToMoRef(host.Id);
         // A host that is not in the compute resource raises NotInClusterException.
         if (target.Host != null && !target.Resource.Host.Contains(target.Host))
         {
            throw ExceptionHelper.CreateClientSideException("ViCore_VmServiceImpl_HostNotInCluster", ErrorCategory.InvalidArgument, host, null,
               typeof(NotInClusterException), ResourceHelper.ResourceService, null, host.Name, target.Resource.Name);
         }
         // Null when no datastore constrains the choice; otherwise the hosts that mount it.
         var mounting = mounted == null ? null : ((Vim.Datastore)GetView(mounted)).Host.Select(mount => mount.Key).ToList();
         var usable = target.Resource.Host.Where(h => GetView(h) is Vim.HostSystem candidate
               && candidate.Runtime.ConnectionState == Vim.HostSystemConnectionState.connected && !candidate.Runtime.InMaintenanceMode).ToList();
         // With mounting null, `mounting?.Contains(h) != false` is true for every host, so the
         // first usable host wins; with a list, only mounting hosts pass. No usable host raises
         // NoUsableHost. Usable hosts of which none mounts the datastore raise InvalidDatastore.
         target.Host ??= usable.FirstOrDefault(h => mounting?.Contains(h) != false)
            ?? throw (usable.Count == 0
               ? ExceptionHelper.CreateClientSideException("ViCore_VmServiceImpl_NoUsableHost", ErrorCategory.InvalidOperation, container, null,
                  typeof(VimException), ResourceHelper.ResourceService, null, target.Resource.Name)
               : ExceptionHelper.CreateClientSideException("Core_VimService_InvalidDatastore", ErrorCategory.InvalidOperation, container, null,
                  typeof(VimException), ResourceHelper.ResourceService, null, GetView(mounted).Name, target.Resource.Name));
         // The default folder is the VM folder of the first datacenter among the pool's ancestors.
         target.Folder = folder == null ? ancestors.OfType<Vim.Datacenter>().First().VmFolder : ViewConverter.ToMoRef(folder.Id);
         return target;
      }

      /// <summary>
      /// The datastore of each of count disks, the VM's own first: the datastore given, or of a datastore cluster (or of all
      /// when none is given) the one the host mounts with the most free space that holds no files of the VMs the new one is
      /// kept apart from (SdrsVMAntiAffinityRule). The disks of the labels a SdrsVMDiskAntiAffinityRule names go each on
      /// another of these datastores.
      /// </summary>
      private (Vim.Datastore Vm, Vim.Datastore[] Disks) DiskDatastores(StorageResourceInterop storage, MoRef host, AdvancedOption[] options, int count,
         string[] labels = null)
      {
         var view = storage == null ? null : GetView(storage);
         // The datastores already used by VMs in anti-affinity rules are excluded from the search.
         var apart = (options ?? new AdvancedOption[0]).OfType<SdrsVMAntiAffinityRule>().SelectMany(rule => rule.VM)
            .SelectMany(vm => ((Vim.VirtualMachine)GetView((VIObjectInterop)vm)).Datastore).ToList();
         // A single datastore is used as given, with no host or rule checks. Otherwise candidates
         // must be mounted by the host and not excluded, and the most free space comes first.
         var candidates = view is Vim.Datastore datastore ? new List<Vim.Datastore> { datastore }
            : FindViews(typeof(Vim.Datastore), view?.MoRef).Cast<Vim.Datastore>()
               .Where(candidate => candidate.Host.Any(mount => mount.Key.Equals(host)) && !apart.Contains(candidate.MoRef))
               .OrderByDescending(candidate => candidate.Summary.FreeSpace).ToList();
         var separate = (options ?? new AdvancedOption[0]).OfType<SdrsVMDiskAntiAffinityRule>().SelectMany(rule => rule.DiskIdentifier).ToList();
         // Default labels match how NewVM's disks are counted: "Hard disk 1" up to "Hard disk n".
         labels ??= Enumerable.Range(1, count).Select(i => "Hard disk " + i).ToArray();
         int next = 0;
         var own = candidates.FirstOrDefault();
         // Separated disks take candidates in order from the first, so the first shares the VM's
         // datastore. Example: candidates A, B, C by free space, with both default disks
         // separated, gives disks A and B and own A.
         var disks = labels.Select(label => separate.Contains(label, StringComparer.OrdinalIgnoreCase) ? candidates.ElementAtOrDefault(next++) : own).ToArray();
         // Throws when there is no candidate, or when separated disks outnumber the candidates.
         if (own == null || disks.Contains(null))
         {
            throw ExceptionHelper.CreateClientSideException("ViCore_VmServiceImpl_NoDatastore", ErrorCategory.ObjectNotFound, storage, null,
               typeof(VimException), ResourceHelper.ResourceService, null, GetView(host).Name);
         }
         return (own, disks);
      }

      /// <summary>
      /// What gives a new VM its high-availability and scheduling settings in its cluster; null when none is given. The
      /// settings need a cluster.
      /// </summary>
      private Action<MoRef> ClusterSettings(Target target, HARestartPriority? restartPriority, HAIsolationResponse? isolationResponse,
         DrsAutomationLevel? drsAutomationLevel)
      {
         if (restartPriority == null && isolationResponse == null && drsAutomationLevel == null)
         {
            return null;
         }
         // Checked when the action is built, before any creation task starts.
         if (!(target.Resource is Vim.ClusterComputeResource cluster))
         {
            throw ExceptionHelper.CreateClientSideException("ViCore_VmServiceImpl_ClusterSettingsNeedCluster", ErrorCategory.InvalidArgument, null, null,
               typeof(NotInClusterException), ResourceHelper.ResourceService, null, target.Resource.Name);
         }
         return vm =>
         {
            var spec = new Vim.ClusterConfigSpecEx();
            if (restartPriority != null || isolationResponse != null)
            {
               var settings = new Vim.ClusterDasVmSettings
               {
                  RestartPriority = restartPriority == null ? null : LowerFirst(restartPriority.ToString()),
                  IsolationResponse = isolationResponse == null ? null : IsolationResponses[isolationResponse.Value],
               };
               spec.DasVmConfigSpec = new[] { new Vim.ClusterDasVmConfigSpec { Operation = "add", Info = new Vim.ClusterDasVmConfigInfo { Key = vm, DasSettings = settings } } };
            }
            if (drsAutomationLevel != null)
            {
               // AsSpecifiedByCluster sends Enabled null, and Disabled sends Enabled false; both
               // leave Behavior null. Any other level sends Enabled true and its lowered name as
               // Behavior.
               bool own = drsAutomationLevel != DrsAutomationLevel.AsSpecifiedByCluster && drsAutomationLevel != DrsAutomationLevel.Disabled;
               var info = new Vim.ClusterDrsVmConfigInfo
               {
                  Key = vm,
                  Enabled = drsAutomationLevel == DrsAutomationLevel.AsSpecifiedByCluster ? (bool?)null : drsAutomationLevel != DrsAutomationLevel.Disabled,
                  Behavior = own ? LowerFirst(drsAutomationLevel.ToString()) : null,
               };
               spec.DrsVmConfigSpec = new[] { new Vim.ClusterDrsVmConfigSpec { Operation = "add", Info = info } };
            }
            // With modify true, the change is merged into the cluster's existing configuration;
            // the task is waited for.
            Call(() => Client.VimClient.WaitForTask(cluster.ReconfigureComputeResource_Task(spec, true)));
         };
      }

      /// <summary>
      /// What adds the rules of the options to the datastore cluster once the VM is made (its disks of the labels the
      /// disk rules name kept apart); null without rules.
      /// </summary>
      private Action<MoRef> StorageRules(StorageResourceInterop storage, AdvancedOption[] options, string name)
      {
         var rules = (options ?? new AdvancedOption[0]).OfType<SdrsVMAntiAffinityRule>().ToList();
         // Every disk rule's labels are pooled into one list.
         var separate = (options ?? new AdvancedOption[0]).OfType<SdrsVMDiskAntiAffinityRule>().SelectMany(rule => rule.DiskIdentifier).ToList();
         if (rules.Count == 0 && separate.Count == 0)
         {
            return null;
         }
         return vm =>
         {
            // The new VM's disks are matched by label, ignoring case.
            var disks = ((Vim.VirtualMachine)GetView(vm)).Config.Hardware.Device.OfType<Vim.VirtualDisk>()
               .Where(disk => separate.Contains(disk.DeviceInfo.Label, StringComparer.OrdinalIgnoreCase));
            var spec = new Vim.StorageDrsConfigSpec
            {
               Rule = rules.Select((rule, i) => new Vim.ClusterAntiAffinityRuleSpec
               {
                  Name = $"{name} anti-affinity {i + 1}",
                  Enabled = true,
                  Vm = rule.VM.Select(other => ViewConverter.ToMoRef(other.Id)).Append(vm).ToArray(),
               }).ToArray(),
               VmConfig = separate.Count == 0 ? null : new[]
               {
                  new Vim.StorageDrsVmConfigInfo
                  {
                     // All labelled disks share one intra-VM rule that keeps them on different
                     // datastores.
                     Vm = vm,
                     IntraVmAntiAffinity = new Vim.VirtualDiskAntiAffinityRuleSpec { Name = $"{name} disks apart", Enabled = true, DiskId = disks.Select(disk => disk.Key).ToArray() },
                  },
               },
            };
            var manager = GetView<Vim.StorageResourceManager>(Client.VimClient.ServiceContent.StorageResourceManager);
            // Applied incrementally to the storage given, addressed by its id.
            Call(() => Client.VimClient.WaitForTask(manager.ConfigureStorageDrsForPod_Task(ViewConverter.ToMoRef(storage.Id), spec, true)));
         };
      }

      private Vim.CustomizationSpec CustomizationSpec(string name)
      {
         var manager = GetView<Vim.CustomizationSpecManager>(Client.VimClient.ServiceContent.CustomizationSpecManager);
         return Call(() => manager.GetCustomizationSpec(name)).Spec;
      }

      private static bool IsWindows(Vim.VirtualMachine vm)
      {
         // The guest id and full name are joined and searched for "windows", ignoring case.
         return $"{vm.Config.GuestId} {vm.Config.GuestFullName}".IndexOf("windows", StringComparison.OrdinalIgnoreCase) >= 0;
      }

      private static string LowerFirst(string text)
      {
         // Turns a name into lower-first form; for example, "PowerOff" becomes "powerOff".
         return char.ToLowerInvariant(text[0]) + text.Substring(1);
      }
   }
}
