/*
 * Provides the shared parameter handling for cmdlets that fetch virtual devices.
 * GetDispatchableMoList builds the parent list: it resolves Id strings into extra VMs or
 * templates, then gathers the VM, Template and Snapshot values in that order.
 * GetMoListFromCmdletParameter throws when that list is empty. EndProcessingErrorHandled runs
 * after output is cached, and it reports Id values and names that matched no device. Subclasses
 * extend the parent list and the mandatory-parameter text through the virtual
 * GetDispatchableMoList and GetMandatoryParameterList.
 */
namespace EvteTo.VimAutomation.ViCore.Cmdlets.Commands {
   using System;
   using System.Collections;
   using System.Collections.Generic;
   using System.Linq;
   using System.Management.Automation;
   using System.Reflection;
   using EvteTo.VimAutomation;
   using EvteTo.VimAutomation.Sdk.Interop.V1;
   using EvteTo.VimAutomation.Sdk.Types.V1;
   using EvteTo.VimAutomation.Sdk.Types.V1.ErrorHandling;
   using EvteTo.VimAutomation.Sdk.Types.V1.ErrorHandling.VimException;
   using EvteTo.VimAutomation.Sdk.Util10;
   using EvteTo.VimAutomation.Sdk.Util10.ErrorHandling;
   using EvteTo.VimAutomation.Sdk.Util10Ps;
   using EvteTo.VimAutomation.Sdk.Util10Ps.BaseCmdlet;
   using EvteTo.VimAutomation.ViCore.Interop.V1;
   using EvteTo.VimAutomation.ViCore.Interop.V1.Inventory;
   using EvteTo.VimAutomation.ViCore.Interop.V1.VM;
   using EvteTo.VimAutomation.ViCore.Interop.V1.VirtualDevice;
   using EvteTo.VimAutomation.ViCore.Types.V1.ErrorHandling;
   using EvteTo.VimAutomation.ViCore.Types.V1.Inventory;
   using EvteTo.VimAutomation.ViCore.Types.V1.VM;
   using EvteTo.VimAutomation.ViCore.Util10;
   using EvteTo.VimAutomation.ViCore.Util10Ps;
   using EvteTo.VimAutomation.ViCore.Util10Ps.BaseCmdlet;
   using VIObjectCoreInterop = EvteTo.VimAutomation.ViCore.Interop.V1.VIObjectCoreInterop;
   using ExceptionHelper = EvteTo.VimAutomation.Sdk.Util10.ErrorHandling.ExceptionHelper;
   
   /// <summary>
   /// Base class for VirtualDevice Getter cmdlets. 
   /// </summary>
   public abstract class VirtualDeviceGetter : EvteTo.VimAutomation.ViCore.Util10Ps.BaseCmdlet.BaseCmdlet
   {
      protected const string VIRTUAL_DEVICE_GETTER = "VirtualDeviceGetter";
      private VirtualMachine[] _vms;
      private Template[] _templates;
      private Snapshot[] _snapshots;
      private string[] _names;
      /// <summary>
      /// Protected so a subclass Id property can write it directly; GetParentsFromIds and
      /// EndProcessingErrorHandled both read it.
      /// </summary>
      protected string[] _id;
      /// <summary>
      /// Holds the Id array that was bound before the latest one, so parents from both values are
      /// resolved.
      /// </summary>
      protected string[] _previousIdValue;
      
      protected VirtualDeviceGetter() : base()
      {
         this._uidDispatchHelper.SimplifyIds = false;
      }
      
      /// <summary>
      /// Gets or sets the VM parameter.
      /// </summary>
      /// <value>
      /// The vm.
      /// </value>
      [ValidateNotNull]
      [Parameter(Position = 0, Mandatory = false, ValueFromPipeline = true, ParameterSetName = VirtualDeviceGetter.VIRTUAL_DEVICE_GETTER)]
      [ObnArgumentTransformation(typeof(VirtualMachine))]
      public VirtualMachine[] VM
      {
         get
         {
            return this._vms;
         }
         set
         {
            this._vms = value;
         }
      }
      
      /// <summary>
      /// Gets or sets the Template parameter.
      /// </summary>
      /// <value>
      /// The template.
      /// </value>
      [ValidateNotNull]
      [Parameter(Position = 1, Mandatory = false, ValueFromPipeline = true, ParameterSetName = VirtualDeviceGetter.VIRTUAL_DEVICE_GETTER)]
      [ObnArgumentTransformation(typeof(Template))]
      public Template[] Template
      {
         get
         {
            return this._templates;
         }
         set
         {
            this._templates = value;
         }
      }
      
      /// <summary>
      /// Gets or sets the Snapshot parameter.
      /// </summary>
      /// <value>
      /// The snapshot.
      /// </value>
      [ValidateNotNull]
      [Parameter(Position = 2, Mandatory = false, ValueFromPipeline = true, ParameterSetName = VirtualDeviceGetter.VIRTUAL_DEVICE_GETTER)]
      public Snapshot[] Snapshot
      {
         get
         {
            return this._snapshots;
         }
         set
         {
            this._snapshots = value;
         }
      }
      
      /// <summary>
      /// Gets or sets the Name parameter.
      /// </summary>
      /// <value>
      /// The name.
      /// </value>
      [ValidateNotNullOrEmpty]
      [Parameter(Mandatory = false, ParameterSetName = VirtualDeviceGetter.VIRTUAL_DEVICE_GETTER)]
      public string[] Name
      {
         get
         {
            return this._names;
         }
         set
         {
            this._names = value;
         }
      }
      
      /// <summary>
      /// See base class.
      /// </summary>
      protected override void GetMoListFromCmdletParameter(out IList<EvteTo.VimAutomation.Sdk.Interop.V1.VIObjectCoreInterop> moList, out string parameterName, out bool isServerParameterObnOnly)
      {
         List<VIObjectCoreInterop> dispatchableMoList = this.GetDispatchableMoList();
         // Fails the call with InvalidArgument when no VM, template, snapshot or Id-derived parent
         // was found.
         if (dispatchableMoList.Count == 0) {
            throw ExceptionHelper.CreateClientSideException("Core_VirtualDeviceGetter_GetMoListFromCmdletParameter_InsufficientParameters", EvteTo.VimAutomation.Sdk.Types.V1.ErrorHandling.VimException.ErrorCategory.InvalidArgument, null, null, typeof(EvteTo.VimAutomation.Sdk.Types.V1.ErrorHandling.VimException.ViError), ResourceHelper.ResourceService, null, this.GetMandatoryParameterList());
         }
         
         moList = dispatchableMoList.ToArray();
         parameterName = "virtual device";
         isServerParameterObnOnly = true;
      }
      
      /// <summary>
      /// See base class.
      /// </summary>
      protected override Type[] AffectedObjectTypes
      {
         get
         {
            return null;
         }
      }
      
      /// <summary>
      /// Determines the MoList to be used for Dispatch strage.
      /// </summary>
      /// <returns> List of IVIObjects to be used for Dispatch strategy. </returns>
      protected virtual List<VIObjectCoreInterop> GetDispatchableMoList()
      {
         // The list is built anew on each call, and nothing here removes duplicates across VM,
         // Template, Snapshot and Id sources.
         List<VIObjectCoreInterop> outputValue = new List<VIObjectCoreInterop>();
         
         //get parents from Ids and Previous ids, these come from from pipeline
         GetParentsFromIds();
         
         if (this._vms != null) {
            outputValue.AddRange(MoHelper.ConvertToVersion<VIObjectCoreInterop>(this._vms));
         }
         
         if (this._templates != null) {
            outputValue.AddRange(MoHelper.ConvertToVersion<VIObjectCoreInterop>(this._templates));
         }
         
         if (this._snapshots != null) {
            outputValue.AddRange(MoHelper.ConvertToVersion<VIObjectCoreInterop>(this._snapshots));
         }
         
         return outputValue;
      }
      
      private void GetParentsFromIds()
      {
         // Previous Ids are resolved before current ones, so their parents come first in the
         // arrays.
         GetParentsFromIds(this._previousIdValue);
         GetParentsFromIds(this._id);
      }
      
      private void GetParentsFromIds(string[] identifiers)
      {
         if (identifiers.HasValue()) {
            foreach (string idString in identifiers) {
               // A distinguished-name Id carries its own connection, so only that connection's
               // client is queried; the loop then moves on without trying the path form below.
               if (DistinguishedName.IsDistinguishedName(idString)) {
                  string connectionID = DistinguishedName.GetConnectionDn(idString);
                  VIAutomation client = ViCoreServiceFactory.ViCoreService.ClientManager.GetClientByConnectionId(connectionID);
                  
                  string parentUid = DistinguishedName.GetParentDn(idString);
                  // Only a parent whose RDN key is "VirtualMachine" is looked up; any other key
                  // adds nothing.
                  switch (DistinguishedName.GetRdnKey(parentUid))
                  {
                     
                     case "VirtualMachine":
                        List<VIObjectInterop> parentResults = client.InventoryService.GetInventory(new string[]{
                                    DistinguishedName.GetRdnValue(parentUid)}, null, null, true);
                        // Exactly one inventory hit is required; zero or several results add
                        // nothing. That hit is sorted into _vms or _templates by its runtime type.
                        if (parentResults.Count == 1) {
                           if (parentResults[0] is VirtualMachine) {
                              EvteTo.VimAutomation.Sdk.Util10.CommonUtil.AppendValue<VirtualMachine>(ref this._vms, (VirtualMachine)parentResults[0]);
                           } else if (parentResults[0] is Template) {
                              EvteTo.VimAutomation.Sdk.Util10.CommonUtil.AppendValue<Template>(ref this._templates, (Template)parentResults[0]);
                           }
                        }
                        break;
                  }
                  continue;
               }
               
               // For example, "VirtualMachine-x/y" splits into two parts; because the first starts
               // with "VirtualMachine", "VirtualMachine-x" is looked up. Ids with any other number
               // of '/' parts are ignored.
               string[] pathComponents = idString.Split('/');
               // name of the parent vm or template
               if (pathComponents.Length == 2) {
                  string vmName = pathComponents[0];
                  if (vmName.StartsWith("VirtualMachine")) {
                     // Without a connection in the Id, every default server from the session
                     // variable is searched.
                     VIAutomation[] viAutomationList = Array.ConvertAll(EvteTo.VimAutomation.ViCore.Util10Ps.BaseCmdlet.SessionStateManager.GetDefaultVIServersFromPSVariable(this.SessionState), delegate(VIServerInterop serverInterop) {
                                 return serverInterop.Client;
                              });
                     // Each server that returns exactly one match appends it, so the same name
                     // found on two servers adds two parents.
                     foreach (VIAutomation viAutomation in viAutomationList) {
                        try {
                           List<VIObjectInterop> parentResults = viAutomation.InventoryService.GetInventory(new string[]{vmName}, null, null, true);
                           if (parentResults.Count == 1) {
                              if (parentResults[0] is VirtualMachine) {
                                 EvteTo.VimAutomation.Sdk.Util10.CommonUtil.AppendValue<VirtualMachine>(ref this._vms, (VirtualMachine)parentResults[0]);
                              } else if (parentResults[0] is Template) {
                                 EvteTo.VimAutomation.Sdk.Util10.CommonUtil.AppendValue<Template>(ref this._templates, (Template)parentResults[0]);
                              }
                           }
                        } catch {
                            // swallowing exception if a viserver doesnt have the VM.
                        }
                        
                     }
                     
                  }
                  
               }
               
            }
         }
      }
      
      protected virtual string GetMandatoryParameterList()
      {
         // Used in the insufficient-parameters message; subclasses prepend their own parameters.
         return "VirtualMachine, Template or Snapshot";
      }
      
      /// <summary>
      /// Writes nonterminating errors if some of the <code>Name</code> parameter values do not represent any virtual devices.
      /// Errors that are related to the <code>Id</code> parameter are also reported.
      /// </summary>
      protected override void EndProcessingErrorHandled()
      {
         // Each literal Id is checked against the cached output and against both Id and Uid; Ids
         // with wildcard characters are skipped, so matching nothing is not an error for them.
         if (!this._id.IsEmpty()) {
            foreach (string aId in this._id) {
               if (!WildcardPattern.ContainsWildcardCharacters(aId)) {
                  var m = EvteTo.VimAutomation.Sdk.Util10Ps.CommonUtil.CreateMatcher(new string[]{aId});
                  
                  // Checks whether a value for the <code>Id</code> parameter is missing in the output.
                  var containsOutput = false;
                  foreach (VirtualDeviceInterop outputObject in this._outputHelper.OutputCache.Values) {
                     if (EvteTo.VimAutomation.Sdk.Util10Ps.CommonUtil.MatchAny(m, outputObject.Id) || EvteTo.VimAutomation.Sdk.Util10Ps.CommonUtil.MatchAny(m, outputObject.Uid)) {
                        containsOutput = true;
                        break;
                     }
                  }
                  
                  if (!containsOutput) {
                     // The noun comes from the CmdletAttribute when the verb is Get; for
                     // GetScsiController that is "ScsiController". Otherwise nounName stays null.
                     var attributes = this.GetType().GetCustomAttributes(typeof(CmdletAttribute), false);
                     string nounName = null;
                     if ((attributes.Length == 1) && (((CmdletAttribute)attributes[0]).VerbName == "Get")) {
                        nounName = ((CmdletAttribute)attributes[0]).NounName;
                     }
                     
                     // A missing Id is reported as ObjectNotFound without stopping the pipeline,
                     // one error for each missing value.
                     this.MessageHelper.WriteNonTerminatingError(ExceptionHelper.CreateClientSideException("Core_VirtualDeviceGetter_EndProcessingErrorHandled", EvteTo.VimAutomation.Sdk.Types.V1.ErrorHandling.VimException.ErrorCategory.ObjectNotFound, null, null, typeof(VimException), ResourceHelper.ResourceService, null, nounName, "Id", aId));
                  }
               }
            }
         }

         // Name values get the same not-found check from the output helper, and it runs after the
         // Id check.
         this._outputHelper.ReportErrorIfNotFound(this.Name, null);
         base.EndProcessingErrorHandled();
      }
   }
}
