/*
 * Manages hosts: their services, NTP, syslog, PCI devices and hardware, plus host profiles. Each
 * host manager is reached through Reached, which first verifies that the host is connected or in
 * maintenance mode. Calls that span several hosts send a host's VimException to the error service
 * and go on with the next host. Hardware data is gathered on parallel tasks after a certificate
 * check for each host. Results are returned in the order the tasks finish.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using EvteTo.VimAutomation.Sdk.Interop.V1;
using EvteTo.VimAutomation.Sdk.Types.V1.ErrorHandling.VimException;
using EvteTo.VimAutomation.Sdk.Util10;
using EvteTo.VimAutomation.ViCore.Cmdlets.Resources;
using EvteTo.VimAutomation.ViCore.Impl.V1.Host;
using EvteTo.VimAutomation.ViCore.Interop.V1;
using EvteTo.VimAutomation.ViCore.Interop.V1.Host;
using EvteTo.VimAutomation.ViCore.Interop.V1.Inventory;
using EvteTo.VimAutomation.ViCore.Interop.V1.Service;
using EvteTo.VimAutomation.ViCore.Types.V1;
using EvteTo.VimAutomation.ViCore.Types.V1.Host;
using EvteTo.VimAutomation.ViCore.Types.V1.Host.Profile;
using EvteTo.VimAutomation.ViCore.Util10;
using ErrorCategory = EvteTo.VimAutomation.Sdk.Types.V1.ErrorHandling.VimException.ErrorCategory;

namespace EvteTo.VimAutomation.ViCore.Impl.V1.Service
{
   /// <summary>
   /// Works through each host's managers (services, date and time, advanced options) and hardware,
   /// and the server's host profile manager. An error of one host in a call on several hosts is
   /// reported through the error service and the call goes on.
   /// </summary>
   internal class SystemManagementServiceImpl : VimServiceBase, SystemManagementService
   {
      /// <summary>
      /// The advanced option key that holds the syslog endpoints.
      /// </summary>
      private const string SysLogOption = "Syslog.global.logHost";

      public SystemManagementServiceImpl(VIAutomation client) : base(client)
      {
      }

      public List<HostServiceInterop> GetVMHostService(IEnumerable<VMHostInterop> vmHost)
      {
         var services = new List<HostServiceInterop>();
         foreach (var host in vmHost)
         {
            try
            {
               var system = Manager<Vim.HostServiceSystem>(host, managers => managers.ServiceSystem);
               // Each service object keeps the host's Uid and the service system reference, so a
               // later start or stop can reach the same system.
               services.AddRange(system.ServiceInfo.Service.Select(service => new HostServiceImpl(Client, host.Uid, system.MoRef, service)));
            }
            catch (VimException e)
            {
               // Only VimException is caught here; any other exception ends the whole call.
               CoreServiceFactory.CoreService.ErrorService.ProcessError(e);
            }
         }
         return services;
      }

      public HostServiceInterop StartVMHostService(HostServiceInterop hostService)
      {
         // ChangeService runs the change and then reads the service again.
         return ChangeService((HostServiceImpl)hostService, (system, key) => system.StartService(key));
      }

      public HostServiceInterop StopVMHostService(HostServiceInterop hostService)
      {
         return ChangeService((HostServiceImpl)hostService, (system, key) => system.StopService(key));
      }

      public string[] GetVmHostNtpServer(VMHostInterop vmHost)
      {
         // The NTP server list is read as the host's date and time system reports it.
         return Manager<Vim.HostDateTimeSystem>(vmHost, managers => managers.DateTimeSystem).DateTimeInfo.NtpConfig.Server;
      }

      /// <summary>
      /// The host keeps its syslog endpoints as one advanced option: "host[:port]" joined by commas.
      /// </summary>
      public NamedIPEndPoint[] SetVmHostSysLogServerEx(VMHostInterop vmHost, NamedIPEndPoint[] sysLogServers)
      {
         var options = Manager<Vim.OptionManager>(vmHost, managers => managers.AdvancedOption);
         // A null array gives an empty value; two endpoints give their texts joined by a comma.
         string value = string.Join(",", (sysLogServers ?? new NamedIPEndPoint[0]).Select(endPoint => endPoint.ToString()));
         Call(() => options.UpdateOptions(new[] { new Vim.KeyAnyValue { Key = SysLogOption, Value = value } }));
         // The option is read back from a new view, so the result shows what the host stored and
         // not what was sent.
         string now = (string)GetView<Vim.OptionManager>(options.MoRef).Setting.First(option => option.Key == SysLogOption).Value;
         // Empty entries are dropped, so an empty value gives an empty array.
         return now.Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries).Select(NamedIPEndPoint.Parse).ToArray();
      }

      public List<VMHostPciDevice> GetVMHostPciDevice(List<VMHostInterop> vmHost, string[] name, PciDeviceClass[] deviceClass)
      {
         // A null host list means every host found by a recursive search.
         var devices = (vmHost ?? Find<VMHostInterop>(typeof(Vim.HostSystem), null, null, null, true))
            .SelectMany(host => ((Vim.HostSystem)GetView(host)).Hardware.PciDevice.Select(device => new VMHostPciDeviceImpl(Client, host, device)))
            .Where(device => deviceClass.IsEmpty() || deviceClass.Contains(device.DeviceClass));
         // Names are filtered after the class filter.
         return Named(devices, name).Cast<VMHostPciDevice>().ToList();
      }

      public IEnumerable<VMHostHardware> GetVMHostHardware(List<VMHostInterop> vmHost, bool waitForAllData, bool skipCACheck, bool skipCNCheck,
         bool skipRevocationCheck)
      {
         // Being an iterator, this method does nothing until it is enumerated, so the certificate
         // checks and task starts happen on the first read.
         var gathering = new List<System.Threading.Tasks.Task<VMHostHardware>>();
         foreach (var host in vmHost)
         {
            try
            {
               // The check runs on the calling thread; a host that fails it is reported and gets
               // no gathering task.
               CheckCertificate(host, Reached(host), skipCACheck, skipCNCheck, skipRevocationCheck);
               // Reached runs again inside the task, so the state check is repeated on the worker
               // thread.
               gathering.Add(System.Threading.Tasks.Task.Run(() => (VMHostHardware)new VMHostHardwareImpl(Client, host, Reached(host))));
            }
            catch (VimException e)
            {
               CoreServiceFactory.CoreService.ErrorService.ProcessError(e);
            }
         }
         if (waitForAllData)
         {
            // The empty continuation lets Wait return even when tasks failed, so failures are
            // handled one by one below and not thrown here.
            System.Threading.Tasks.Task.WhenAll(gathering).ContinueWith(_ => { }).Wait();
         }
         while (gathering.Count > 0)
         {
            // WaitAny returns the index of the first task to finish, so results come out in
            // completion order, not host order.
            var done = gathering[System.Threading.Tasks.Task.WaitAny(gathering.ToArray())];
            gathering.Remove(done);
            // A task that failed with a VimException is reported and skipped; reading Result on a
            // task that failed any other way throws.
            if (done.Exception?.InnerException is VimException e)
            {
               CoreServiceFactory.CoreService.ErrorService.ProcessError(e);
               continue;
            }
            yield return done.Result;
         }
      }

      public List<VMHostProfile> GetVMHostProfile(string name)
      {
         var profiles = GetView<Vim.HostProfileManager>(Client.VimClient.ServiceContent.HostProfileManager).Profile
            .Select(profile => new VMHostProfileImpl(Client, GetView<Vim.HostProfile>(profile)));
         // The single name is wrapped in an array because Named filters by a list of names.
         return Named(profiles, new[] { name }).Cast<VMHostProfile>().ToList();
      }

      public VMHostProfile ImportVMHostProfile(string filePath, string name, string description, VMHostInterop referenceHost)
      {
         var spec = new Vim.HostProfileSerializedHostProfileSpec
         {
            Name = name,
            Annotation = description,
            ProfileConfigString = File.ReadAllText(filePath),
            ReferenceHost = referenceHost == null ? null : ViewConverter.ToMoRef(referenceHost.Id),
         };
         var manager = GetView<Vim.HostProfileManager>(Client.VimClient.ServiceContent.HostProfileManager);
         return new VMHostProfileImpl(Client, GetView<Vim.HostProfile>(Call(() => manager.CreateProfile(spec))));
      }

      /// <summary>
      /// The host's view when the server reaches the host: it is connected (maintenance mode too).
      /// </summary>
      private Vim.HostSystem Reached(VMHostInterop host)
      {
         // A host in any other state fails here, before its view is fetched.
         SharedParameterHelper.VerifyVmHostState(host, VMHostState.Connected, VMHostState.Maintenance);
         return (Vim.HostSystem)GetView(host);
      }

      private T Manager<T>(VMHostInterop host, Func<Vim.HostConfigManager, Vim.ManagedObjectReference> manager) where T : Vim.ViewBase
      {
         // Every manager lookup goes through Reached, so a disconnected host fails before its
         // managers are touched.
         return GetView<T>(manager(Reached(host).ConfigManager));
      }

      private HostServiceInterop ChangeService(HostServiceImpl service, Action<Vim.HostServiceSystem, string> change)
      {
         // The change runs on a freshly fetched service system view.
         Call(() => change(GetView<Vim.HostServiceSystem>(service.ServiceSystem), service.Key));
         // The system is fetched again after the change, so the returned service carries its new
         // state.
         var system = GetView<Vim.HostServiceSystem>(service.ServiceSystem);
         // First throws when the service key is no longer listed.
         return new HostServiceImpl(Client, service.HostUid, system.MoRef, system.ServiceInfo.Service.First(s => s.Key == service.Key));
      }

      /// <summary>
      /// The checks of the host's certificate that are not skipped. The CA check trusts what a
      /// connection's certificate check trusts; a certificate it does not trust fails.
      /// </summary>
      private static void CheckCertificate(VMHostInterop host, Vim.HostSystem view, bool skipCACheck, bool skipCNCheck, bool skipRevocationCheck)
      {
         var certificate = view.Certificate;
         // The callback always returns false, so a certificate the user has not accepted fails the
         // CA check.
         var trust = ViCoreServiceFactory.ViCoreService.GetServerCertificateValidationManager((action, validator) => false, null);
         // The checks run in the order CA, CN, revocation, and only the first failure is named.
         // For example, a certificate whose subject differs from the host name fails with "CN"
         // when the CA check is skipped or passes.
         string failed = !skipCACheck && !trust.ValidateServerCertificate(host.Name, certificate?.Thumbprint) ? "CA"
            : !skipCNCheck && !string.Equals(certificate?.Subject, host.Name, StringComparison.OrdinalIgnoreCase) ? "CN"
            : !skipRevocationCheck && certificate?.Revoked != false ? "revocation"
            : null;
         if (failed != null)
         {
            // The host is attached as the error's target, so the caller's error service can report
            // it per host.
            throw new VimException("Core_SystemManagementService_GetVMHostHardware_CertificateCheck", ErrorCategory.SecurityError,
               string.Format(Strings.Core_SystemManagementService_GetVMHostHardware_CertificateCheck, host.Name, failed), targetObject: host);
         }
      }
   }
}
