using EvteTo.VimAutomation.ViCore.Interop.V1;
using EvteTo.VimAutomation.ViCore.Types.V1;
using EvteTo.VimAutomation.ViCore.Util10;

namespace EvteTo.VimAutomation.ViCore.Cmdlets.Commands.Host
{
   using System;
   using System.Collections.Generic;
   using System.Linq;
   using System.Management.Automation;

   using EvteTo.VimAutomation.ViCore.Interop.V1.Host.Networking;
   using EvteTo.VimAutomation.ViCore.Interop.V1.Task;
   using EvteTo.VimAutomation.ViCore.Types.V1.Host.Networking;

   using EvteTo.VimAutomation.Sdk.Types.V1.ErrorHandling.VimException;
   using EvteTo.VimAutomation.Sdk.Util10;
   using EvteTo.VimAutomation.Sdk.Util10.ErrorHandling;
   using EvteTo.VimAutomation.ViCore.Util10Ps.BaseCmdlet;
   using Strings = EvteTo.VimAutomation.ViCore.Cmdlets.Resources.Strings;

   /// <summary>
   /// <para type="synopsis">
   /// The Set-SecurityPolicy cmdlet modifies the security policies for a standard or distributed virtual switch or
   /// standard or distributed virtual port port group. A standard virtual switch policy cannot be 
   /// applied to a port group (and the other way around). There three settings that can be modified: 
   /// AllowPromiscuous, ForgedTransmits and MacChanges. Any of them can be modified independently 
   /// from the others by specifying the corresponding parameters.
   /// </para>
   /// <para type="description">
   /// The Set-SecurityPolicy cmdlet modifies the security policies for a standard or distributed virtual 
   /// switch or standard or distributed virtual port port group. A standard virtual switch policy 
   /// cannot be applied to a port group (and the other way around). 
   /// There three settings that can be modified: AllowPromiscuous, ForgedTransmits and MacChanges. 
   /// Any of them can be modified independently from the others by specifying the corresponding parameters.
   /// 
   /// AllowPromiscuous:
   /// Protects your virtual network against denial of service and unnecessary overhead to the 
   /// inspecting VM. This flag is used if the virtual switch is intended to provide switching among 
   /// multiple virtual machines and VM to VM networking is needed without virtual machines on other 
   /// ESX Server systems. Place the virtual switch in promiscuous mode to enable the virtual switch 
   /// to monitor the network traffic and relay the packets to the correct connected virtual machines.
   /// 
   /// ForgedTransmits:
   /// Eliminate the possibility of MAC impersonation. If this flag is set to FALSE, the virtual 
   /// Ethernet adapters are prohibited from transmitting packets that contain a source MAC address 
   /// that is different from the initial (and the current) MAC address of the virtual adapter. 
   /// In that way a virtual machine cannot impersonate other virtual machines.
   /// 
   /// MacChanges:
   /// Eliminate the possibility of MAC address variations. If set to FALSE, the virtual Ethernet 
   /// adapters are prohibited from receiving frames with a source MAC address that is different 
   /// from the initial MAC address that you can retrieve through Get-NetworkAdapter.
   /// 
   /// </para>
   /// <para type="link" uri="(Get-SecurityPolicy, Get-VirtualPortGroup, Get-VirtualSwitch, Get-VirtualPortGroup)">
   /// Get-SecurityPolicy
   /// Get-VirtualPortGroup
   /// Get-VirtualPortGroup
   /// Get-VirtualSwitch
   /// </para>
   /// </summary>
   /// <example>
   /// <code>C:\PS>Set-SecurityPolicy -VirtualSwitchPolicy (Get-VirtualSwitch -Name vSwitch0 | Get-SecurityPolicy) -AllowPromiscuous $false -MacChanges $false
   /// </code>
   /// <para>
   /// Sets the AllowPromiscuous and MacChanges flags of the "vSwitch0" vSwitch to $false.
   /// </para>
   /// </example>
   /// <example>
   /// <code>C:\PS>Get-VirtualSwitch -Name vSwitch0 | Get-SecurityPolicy | Set-SecurityPolicy -AllowPromiscuous $false -MacChanges $false</code>
   /// <para>
   /// Sets the AllowPromiscuous and MacChanges flags of the "vSwitch0" vSwitch to $false.
   /// </para>
   /// </example>
   [Cmdlet(VerbsCommon.Set, "SecurityPolicy", SupportsShouldProcess = true, ConfirmImpact = ConfirmImpact.Medium)]
   [OutputType(typeof(SecurityPolicy))]
   public class SetSecurityPolicy : BaseCmdlet
   {
      /// <summary>
      /// The two parameter set names select which policy array is read and which service call runs;
      /// every branch in this class compares against these exact strings.
      /// </summary>
      private const string SwitchParameterSet = "switch";
      private const string PortGroupParameterSet = "portgroup";

       /// <summary>
       /// Each flag has a paired Specified field so an omitted parameter can be passed on as null,
       /// leaving that setting unchanged, while an explicit $false is still sent as false.
       /// </summary>
       private VirtualSwitchSecurityPolicy[] _switchPolicies;
       private VirtualPortgroupSecurityPolicy[] _pgPolicies;
       private bool _allowPromiscuous;
       private bool _allowPromiscuousSpecified;
       private bool _forgedTransmits;
       private bool _forgedTransmitsSpecified;
       private bool _macChanges;
       private bool _macChangesSpecified;
       private bool _allowPromiscuousInherited;
       private bool _allowPromiscuousInheritedSpecified;
       private bool _forgedTransmitsInherited;
       private bool _forgedTransmitsInheritedSpecified;
       private bool _macChangesInherited;
       private bool _macChangesInheritedSpecified;


      public SetSecurityPolicy()
      {
         // These six flags are excluded from parameter backup; their state lives in the Specified
         // fields set by the property setters, not in the raw values alone.
         _parameterBackupHelper.
            SetPropertySkipList(
               new[]
               {
                  "AllowPromiscuousInherited",
                  "ForgedTransmitsInherited",
                  "MacChangesInherited",
                  "AllowPromiscuous",
                  "ForgedTransmits",
                  "MacChanges"
               }
            );
      }
      #region Cmdlet parameters

      [Parameter(Position = 0, Mandatory = true, ValueFromPipeline = true, ParameterSetName = SwitchParameterSet)]
      [ValidateNotNull]
      public VirtualSwitchSecurityPolicy[] VirtualSwitchPolicy
      {
         get
         {
            return _switchPolicies;
         }

         set
         {
            _switchPolicies = value;
         }
      }

      [Parameter(Position = 0, Mandatory = true, ValueFromPipeline = true, ParameterSetName = PortGroupParameterSet)]
      [ValidateNotNull]
      public VirtualPortgroupSecurityPolicy[] VirtualPortGroupPolicy
      {
         get
         {
            return _pgPolicies;
         }

         set
         {
            _pgPolicies = value;
         }
      }

      /// <summary>
      /// Inheritance flags exist only in the port group set; a standard or distributed switch
      /// policy has no parent to inherit from.
      /// </summary>
      [Parameter(ParameterSetName = PortGroupParameterSet)]
      public bool AllowPromiscuousInherited
      {
         get
         {
            return _allowPromiscuousInherited;
         }

         // Setting the value also marks it as specified, so only parameters actually bound by
         // PowerShell reach the service as non-null.
         set
         {
            _allowPromiscuousInherited = value;
            _allowPromiscuousInheritedSpecified = true;
         }
      }

      [Parameter(ParameterSetName = PortGroupParameterSet)]
      public bool ForgedTransmitsInherited
      {
         get
         {
            return _forgedTransmitsInherited;
         }

         set
         {
            _forgedTransmitsInherited = value;
            _forgedTransmitsInheritedSpecified = true;
         }
      }

      [Parameter(ParameterSetName = PortGroupParameterSet)]
      public bool MacChangesInherited
      {
         get
         {
            return _macChangesInherited;
         }

         set
         {
            _macChangesInherited = value;
            _macChangesInheritedSpecified = true;
         }
      }

      [Parameter(ParameterSetName = SwitchParameterSet)]
      [Parameter(ParameterSetName = PortGroupParameterSet)]
      public bool AllowPromiscuous
      {
         get
         {
            return _allowPromiscuous;
         }

         set
         {
            _allowPromiscuous = value;
            _allowPromiscuousSpecified = true;
         }
      }

      [Parameter(ParameterSetName = SwitchParameterSet)]
      [Parameter(ParameterSetName = PortGroupParameterSet)]
      public bool ForgedTransmits
      {
         get
         {
            return _forgedTransmits;
         }

         set
         {
            _forgedTransmits = value;
            _forgedTransmitsSpecified = true;
         }
      }

      [Parameter(ParameterSetName = SwitchParameterSet)]
      [Parameter(ParameterSetName = PortGroupParameterSet)]
      public bool MacChanges
      {
         get
         {
            return _macChanges;
         }

         set
         {
            _macChanges = value;
            _macChangesSpecified = true;
         }
      }

      #endregion
      /// <summary>
      /// An empty array means no object types are reported as affected by this cmdlet.
      /// </summary>
      protected override Type[] AffectedObjectTypes
      {
         get { return new Type[] { }; }
      }
      /// <summary>
      /// The policy array of the active parameter set becomes the object list handed to DoWork; the
      /// other array is null in that case and is never read.
      /// </summary>
      protected override void GetMoListFromCmdletParameter( out IList<EvteTo.VimAutomation.Sdk.Interop.V1.VIObjectCoreInterop> moList, out string parameterName, out bool isServerParameterObnOnly )
      {
         if ( ParameterSetName == SwitchParameterSet )
         {
            moList = _switchPolicies.ConvertToVersion<EvteTo.VimAutomation.Sdk.Interop.V1.VIObjectCoreInterop>();
            parameterName = "VirtualSwitchPolicy";
         }
         else
         {
            moList = _pgPolicies.ConvertToVersion<EvteTo.VimAutomation.Sdk.Interop.V1.VIObjectCoreInterop>();
            parameterName = "VirtualPortGroupPolicy";
         }
         // False here, whereas MoveDatastore passes true for the same flag.
         isServerParameterObnOnly = false;
      }
      /// <summary>
      /// Validation sees the same null-or-value triples that DoWork later sends, so a combination
      /// rejected here never reaches the server.
      /// </summary>
      protected override void TryValidateParameterList_OnBeginProcessing()
      {
         if ( ParameterSetName == SwitchParameterSet )
         {
            SharedParameterHelper.ValidateSetSwitchSecurityPolicy(
               _allowPromiscuousSpecified ? (bool?) _allowPromiscuous : null,
               _forgedTransmitsSpecified ? (bool?) _forgedTransmits : null,
               _macChangesSpecified ? (bool?) _macChanges : null );
         }
         else
         {
            SharedParameterHelper.ValidateSetPortGroupSecurityPolicy(
               _allowPromiscuousSpecified ? (bool?) _allowPromiscuous : null,
               _forgedTransmitsSpecified ? (bool?) _forgedTransmits : null,
               _macChangesSpecified ? (bool?) _macChanges : null,
               _allowPromiscuousInheritedSpecified ? (bool?) _allowPromiscuousInherited : null,
               _forgedTransmitsInheritedSpecified ? (bool?) _forgedTransmitsInherited : null,
               _macChangesInheritedSpecified ? (bool?) _macChangesInherited : null );
         }
      }

      /// <summary>
      /// Each policy is applied through its own service call and written to the pipeline at once;
      /// the returned task list is always empty because the work is not tracked as tasks.
      /// </summary>
      protected override List<TaskInterop> DoWork(VIAutomation client, List<EvteTo.VimAutomation.ViCore.Interop.V1.VIObjectCoreInterop> moList)
      {

         var actionMessage = GetActionMessage();
         VirtualSwitchSecurityPolicyInterop result;
         VirtualPortGroupSecurityPolicyInterop pgResult;
         // The cast in each loop depends on the parameter set: switch policies in the switch set,
         // port group policies otherwise.
         if (ParameterSetName == SwitchParameterSet)
         {
            foreach (VirtualSwitchSecurityPolicyInterop virtualSwitchPolicy in moList)
            {
               if (ShouldProcess(GetTargetDescription(virtualSwitchPolicy), actionMessage))
               {
                  try
                  {
                     result = client.VirtualNetworkService.SetVirtualSwitchSecurityPolicy(
                        virtualSwitchPolicy,
                        _allowPromiscuousSpecified ? (bool?) _allowPromiscuous : null,
                        _forgedTransmitsSpecified ? (bool?) _forgedTransmits : null,
                        _macChangesSpecified ? (bool?) _macChanges : null );
                     WriteObject( result );
                  }
                  catch (VimException vimException)
                  {
                     this._messageHelper.WriteNonTerminatingError(vimException);
                  }
               }
            }
         }
         else
         {
            foreach ( VirtualPortGroupSecurityPolicyInterop portGroupPolicy in moList )
            {
               if ( ShouldProcess( GetTargetDescription( portGroupPolicy ), actionMessage ) )
               {
                   try
                   {
                       pgResult = client.VirtualNetworkService.SetVirtualPortgroupSecurityPolicy(
                          portGroupPolicy,
                          _allowPromiscuousSpecified ? (bool?) _allowPromiscuous : null,
                          _forgedTransmitsSpecified ? (bool?) _forgedTransmits : null,
                          _macChangesSpecified ? (bool?) _macChanges : null,
                          _allowPromiscuousInheritedSpecified ? (bool?) _allowPromiscuousInherited : null,
                          _forgedTransmitsInheritedSpecified ? (bool?) _forgedTransmitsInherited : null,
                          _macChangesInheritedSpecified ? (bool?) _macChangesInherited : null );
                       WriteObject( pgResult );
                   }
                   catch (VimException vimException)
                   {
                       this._messageHelper.WriteNonTerminatingError(vimException);
                   }
               }
            }
         }
         // No tasks are returned because every change was applied and written synchronously above.
         return new List<TaskInterop>();
      }

      /// <summary>
      /// The confirmation target names the port group the policy belongs to, for example
      /// "SecurityPolicy of Virtual PortGroup: 'VM Network'".
      /// </summary>
      private string GetTargetDescription(VirtualPortGroupSecurityPolicyInterop portGroupPolicy)
      {
         return string.Format("SecurityPolicy of Virtual PortGroup: '{0}'",
            portGroupPolicy.VirtualPortGroup.Name);
      }

      private static string GetTargetDescription(VirtualSwitchSecurityPolicyInterop virtualSwitchPolicy)
      {
         return string.Format("SecurityPolicy of Virtual Switch: '{0}'",
            virtualSwitchPolicy.VirtualSwitch.Name);
      }

      /// <summary>
      /// The confirmation message lists every flag the parameter set allows, not only those the
      /// user actually passed.
      /// </summary>
      private string GetActionMessage()
      {
         List<string> modifiedProperties = new List<string>( new []
                                                            {
                                                               "AllowPromiscuous", "MacChanges", "ForgedTransmits"
                                                            } );
         // The port group set adds its three Inherited flags, so it lists six names against three
         // for a switch.
         if ( ParameterSetName == PortGroupParameterSet)
         {
           modifiedProperties.AddRange( new[] {"AllowPromiscuousInherited", "MacChangesInherited", "ForgedTransmitsInherited"});
         }

         return GetConfirmMessage( modifiedProperties.ToArray() );
      }


   }
}
