using System.Collections.Generic;
using System.Management.Automation;
using System.Linq;
using EvteTo.VimAutomation.ViCore.Misc;
using EvteTo.VimAutomation.Sdk.Types.V1;
using EvteTo.VimAutomation.Sdk.Types.V1.ErrorHandling;
using EvteTo.VimAutomation.Sdk.Types.V1.ErrorHandling.VimException;
using EvteTo.VimAutomation.Sdk.Util10;
using EvteTo.VimAutomation.ViCore.Util10;
using EvteTo.VimAutomation.ViCore.Util10Ps.BaseCmdlet;

using EvteTo.VimAutomation.Sdk.Interop.V1;

using EvteTo.VimAutomation.ViCore.Interop.V1;
using EvteTo.VimAutomation.ViCore.Interop.V1.Task;
using EvteTo.VimAutomation.ViCore.Interop.V1.Host.Networking.Nic;
using EvteTo.VimAutomation.ViCore.Interop.V1.Host.Networking;
using EvteTo.VimAutomation.ViCore.Interop.V1.Inventory;
using EvteTo.VimAutomation.ViCore.Types.V1.Host;
using VIObjectCoreInterop = EvteTo.VimAutomation.ViCore.Interop.V1.VIObjectCoreInterop;

namespace EvteTo.VimAutomation.ViCore.Cmdlets.Commands.Host
{
   /// <summary>
   /// Collects network adapters for one connection from hosts, virtual switches or port groups, and
   /// writes them to the shared output in a single batch.
   /// </summary>
   public class GetVMHostNetworkAdapterWorker : CmdletWorker
   {
      #region Private members

      private readonly SwitchParameter _physical;
      private readonly SwitchParameter _vmKernel;
      private readonly SwitchParameter _console;
      private readonly string[] _name;
      /// <summary>
      /// Not readonly: DoWork replaces it with the plain (non distinguished name) ids before the
      /// host and switch lookups use it.
      /// </summary>
      private string[] _id; 
      private readonly bool _switchOrPortGroupSpecified;
      private IList<VirtualPortGroupBaseInterop> _portGroup;

      #endregion

	   public GetVMHostNetworkAdapterWorker(ThreadSafeList outputSink, string connectionId, List<VIObjectCoreInterop> moList, SwitchParameter physical, SwitchParameter vmKernel, SwitchParameter console, string[] name, bool switchOrPortGroupSpecified, IList<VirtualPortGroupBaseInterop> portGroup, string[] id)
         : base(outputSink, connectionId, moList)
      {
         this._physical = physical;
         this._id = id;
         this._switchOrPortGroupSpecified = switchOrPortGroupSpecified;
         this._name = name;
         this._console = console;
         this._vmKernel = vmKernel;
         this._portGroup = portGroup;
      }

      #region CmdletWorker overrides

      /// <summary>
      /// The start point of GetVMHostNetworkAdapterWorker - collects and returns HostNicInterop objects for hosts and/or virtual switches and/or portgroups.
      /// </summary>
      /// <param name="moList">List of objects for which HostNicInterop objects are to be collected - hosts, switches, portgroups</param>
      /// <returns>null</returns>
      protected override List<TaskInterop> DoWork(List<VIObjectCoreInterop> moList)
      {
         // When none of -Physical, -Console or -VMKernel is given, all three kinds are retrieved;
         // otherwise only the kinds asked for.
         bool retrievePhysicalNics, retrieveConsoleNics, retrieveVmKernelNics;
         List<HostNicInterop> hostNicList = new List<HostNicInterop>();        

         List<string> hostIdUidsToRetrieveNics = new List<string>();
         
         // if no switch is specified, get all hosts matching the id restrictions and return their nics,
         // otherwise return only such for the matching switches on the respective hosts
         if (this._physical.IsPresent || this._console.IsPresent || this._vmKernel.IsPresent)
         {
            retrievePhysicalNics = this._physical.IsPresent;
            retrieveConsoleNics = this._console.IsPresent;
            retrieveVmKernelNics = this._vmKernel.IsPresent;
         }
         else
         {
            retrievePhysicalNics = true;
            retrieveConsoleNics = true;
            retrieveVmKernelNics = true;
         }

         //Handles host ids. Returns the appropriate nics.
         if (null != this._id)
         {
            List<Pair<string, string>> tempIdParams = new List<Pair<string, string>>();
            List<string> tempParentHostIds = new List<string>();
            // when "*" is used for the '-Id' parameter different distinguished names could refer to the same host, so there must be strict rule for grouping host ids
            foreach (string id in this._id)
            {
               // A distinguished name id is split into its VMHost part and its own last value, so
               // those nics are fetched from the named host directly; any other id is kept as a
               // plain nic filter.
               if (DistinguishedName.IsDistinguishedName(id))
               {
                  string tempHostIdUid = DistinguishedName.GetRdnValue(id, "VMHost");
                  string tempNicId = DistinguishedName.GetRdnValue(id);
                  tempIdParams.Add(new Pair<string, string>(tempHostIdUid, tempNicId));
                  tempParentHostIds.Add(tempHostIdUid);
               }
               else
               {
                  hostIdUidsToRetrieveNics.Add(id);
               }                  
            }

            // Nics found by distinguished name are added here and are not filtered again by the
            // switch or host paths below.
            if (tempIdParams.Count > 0)
            {
               hostNicList.AddRange(HandleUids(retrievePhysicalNics, retrieveVmKernelNics, retrieveConsoleNics, tempIdParams, tempParentHostIds));
            }
         }

         // will accept either hosts or switches
         List<VirtualSwitchBaseInterop> virtualSwitchList = new List<VirtualSwitchBaseInterop>();
         List<VMHostInterop> hostList = new List<VMHostInterop>();
         if (moList != null)
         {
            foreach (VIObjectCoreInterop currMo in moList)
            {
               // Any other object type in moList is ignored.
               if (currMo is VirtualSwitchBaseInterop)
               {
                  virtualSwitchList.Add((VirtualSwitchBaseInterop)currMo);
               }
               else if (currMo is VMHostInterop)
               {
                  hostList.Add((VMHostInterop)currMo);
               }
            }
         }
         // No custom id parameter is specified when calling the 'Get-VMHostNetworkAdapter' cmdlet returns matching nics from all hosts
			if (hostIdUidsToRetrieveNics.Any() || CommonUtil.IsEmpty(this._id))
         {
            // From here on only plain ids act as filters; for example ids "vmnic0" and a host
            // distinguished name leave just "vmnic0".
            this._id = hostIdUidsToRetrieveNics.ToArray();
            // both SwitchesInterop and hosts could be valid args
            //       If switches are present, interpret this._id to use with switches
            if (this._switchOrPortGroupSpecified)
            {
               hostNicList.AddRange(this.DoWorkForSwitchOrPortGroup(retrievePhysicalNics, hostList, retrieveConsoleNics, retrieveVmKernelNics, virtualSwitchList));
            }
            else
            {
               bool filter = false;
               // With no host or switch input, all hosts are listed without a power state filter
               // and only Connected or Maintenance ones are kept, so DoWorkForHost can skip its
               // own state check.
               if (hostList.Count == 0)
               {
                  // Do NOT filter by PowerState
                  hostList = this.Client.InventoryService.GetVMHost(null, null, null, true, null, null, null, null, null);
                  List<VMHostInterop> acceptedHostList = new List<VMHostInterop>();
                  foreach (VMHostInterop vmhost in hostList)
                  {
                     if (vmhost.State == VMHostState.Connected || vmhost.State == VMHostState.Maintenance)
                     {
                        acceptedHostList.Add(vmhost);
                     }
                  }
                  hostList = acceptedHostList;
                  filter = true;
               }
               //       this._id will be considered only when using hosts
               foreach (VMHostInterop currHost in hostList)
               {
                  // Hosts passed in moList keep filter false, so each is checked in DoWorkForHost
                  // and a disconnected one is reported there as an error.
                  hostNicList.AddRange(this.DoWorkForHost(currHost, this._id, retrievePhysicalNics, retrieveConsoleNics, retrieveVmKernelNics, filter));
               }
            }
         }

         if (hostNicList.HasValue())
         {
            WriteOutput(hostNicList, true);
         }
         return null;
      }

      // Performs the actual hostNic retrieval
      private List<HostNicInterop> HandleUids(bool retrievePhysicalNics, bool retrieveVmKernelNics, bool retrieveConsoleNics, List<Pair<string, string>> idParams, List<string> parentHostIds)
      {
         List<HostNicInterop> tempHostNicList = new List<HostNicInterop>();

         // Every host named by a distinguished name is looked up in one call, even if several ids
         // name the same host.
         List<VMHostInterop> hostList = Client.InventoryService.GetVMHost(parentHostIds, null, null, true, null, null, null, null, null);

			foreach (VMHostInterop currHost in hostList)
         {
            var tempNicIds = new List<string>();
            foreach (Pair<string, string> idParam in idParams)
            {
               string tempHostId = idParam.Left;
               string tempNicId = idParam.Right;
               // Different distinguished names could refer to the same host, so the nics id should be assembled for every host from set
					if (currHost.Id == tempHostId)
               {
                  tempNicIds.Add(tempNicId);
               }
            }
            tempHostNicList.AddRange(this.DoWorkForHost(currHost, tempNicIds.ToArray(), retrievePhysicalNics, retrieveConsoleNics, retrieveVmKernelNics, false));
         }

         return tempHostNicList;
      }

      // gets nics from hosts using vSwitches or dvPortGroups
      private List<HostNicInterop> DoWorkForSwitchOrPortGroup(bool retrievePhysicalNics, List<VMHostInterop> hostList, bool retrieveConsoleNics, bool retrieveVmKernelNics, List<VirtualSwitchBaseInterop> virtualSwitchList)
      {
         List<HostNicInterop> hostNics = new List<HostNicInterop>();

         // With no switches in moList, the switches come from the given port groups, each added
         // once by Uid; port groups with no switch are skipped.
         if (CommonUtil.IsEmpty(virtualSwitchList))
         {
            // only need to add elements (switches - from inputted virtual port groups) to virtualSwitchList
			   foreach (VirtualPortGroupBaseInterop portGroup in _portGroup)
			   {
				   if (portGroup.VirtualSwitch != null)
				   {
					   // if the switch doesn't exist yet, we need to add it
					   VirtualSwitchBaseInterop portGroupSwitch = MoHelper.ConvertToVersion<VirtualSwitchBaseInterop>(portGroup.VirtualSwitch);
					   if (virtualSwitchList.Find(vs => vs.Uid == portGroupSwitch.Uid) == null)
					   {
						   virtualSwitchList.Add(portGroupSwitch);
					   }
				   }
			   }
         }

         foreach (VirtualSwitchBaseInterop virtualSwitch in virtualSwitchList)
         {
			   try
			   {
				   // in a foreach cycle because it might be called multiple time in pipeline
				   // If the portGroup parameter is specified only bring the physical nics for all the specified portGroups
				   // No -Physical parameter in this case so vmkernel, consoleOS and physical are implied
				   IList<VirtualPortGroupBaseInterop> virtualPortGroup = null;
				   // Only the port groups that sit on this switch are passed on; a port group on
				   // no given switch yields nothing.
				   if (CommonUtil.HasValue(this._portGroup))
				   {
					   var portGroupList = new List<VirtualPortGroupBaseInterop>(this._portGroup);
					   virtualPortGroup = portGroupList.FindAll(pg => pg.VirtualSwitch != null && pg.VirtualSwitch.Uid == virtualSwitch.Uid);
				   }

				   // if virtualPortGroup == null means no portGroups were provided. If PortGroups were provided they
				   // should be present on any of the provided virtual switches
				   if (virtualPortGroup == null || virtualPortGroup.HasValue())
				   {
					   var res = this.Client.VirtualNetworkService.GetVMHostNetworkAdapter(virtualSwitch, virtualPortGroup,
																														  hostList,
																														  retrievePhysicalNics,
																														  retrieveConsoleNics,
																														  retrieveVmKernelNics,
																														  this._name, this._id);
					   if (res != null)
					   {
						   hostNics.AddRange(res);
					   }
				   }
			   }
			   catch (VimException vim)
			   {
				   // A failure on one switch is reported and the loop goes on with the remaining
				   // switches.
				   CoreServiceFactory.CoreService.ErrorService.ProcessError(vim);
			   }
         }

         return hostNics;
      }

      /// <summary>
      /// isHostStateCheckPassed true means the caller already kept only Connected or Maintenance
      /// hosts; otherwise the state is checked here and a failure is reported as an error.
      /// </summary>
      private HostNicInterop[] DoWorkForHost(VMHostInterop host, string[] id, bool retrievePhysicalNics, bool retrieveConsoleNics, bool retrieveVmKernelNics, bool isHostStateCheckPassed)
      {
         // Returned as is when the call fails, so callers can always AddRange the result.
         var hostNics = new HostNicInterop[0];

         try
         { 
            if (!isHostStateCheckPassed)
            {
               SharedParameterHelper.VerifyVmHostState(host, new[] { VMHostState.Connected, VMHostState.Maintenance });
            }

			   hostNics =
				   this.Client.VirtualNetworkService.GetVMHostNetworkAdapter(host,
																							retrievePhysicalNics,
																							retrieveConsoleNics,
																							retrieveVmKernelNics,
																							this._name, id);
         }
         catch (VimException vim)
         {
			   // The error is reported and the empty array returned, so the other hosts are still
			   // processed.
			   CoreServiceFactory.CoreService.ErrorService.ProcessError(vim);
         }

         return hostNics;
      }

      #endregion
   }
}
