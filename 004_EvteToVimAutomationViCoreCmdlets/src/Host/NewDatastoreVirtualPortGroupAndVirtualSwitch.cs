using System;
using System.Collections.Generic;
using System.Management.Automation;
using EvteTo.VimAutomation.Sdk.Interop;
using EvteTo.VimAutomation.Sdk.Interop.V1;
using EvteTo.VimAutomation.ViCore.Cmdlets.Commands.Framework.DefaultValue;
using EvteTo.VimAutomation.ViCore.Interop.V1;
using EvteTo.VimAutomation.ViCore.Interop.V1.DatastoreManagement;
using EvteTo.VimAutomation.ViCore.Interop.V1.Task;
using EvteTo.VimAutomation.ViCore.Util10;
using sdkConnection = EvteTo.VimAutomation.Sdk.Types.V1.VIConnection;
using EvteTo.VimAutomation.Sdk.Util10;
using sdkObjectCore = EvteTo.VimAutomation.Sdk.Interop.V1.VIObjectCoreInterop;
using VIObjectCoreInterop = EvteTo.VimAutomation.ViCore.Interop.V1.VIObjectCoreInterop;
using EvteTo.VimAutomation.Sdk.Types.V1.ErrorHandling;
using EvteTo.VimAutomation.Sdk.Types.V1.ErrorHandling.VimException;
using EvteTo.VimAutomation.Sdk.Util10.ErrorHandling;
using EvteTo.VimAutomation.Sdk.Util10Ps.BaseCmdlet;
using EvteTo.VimAutomation.ViCore.Impl.V1;
using EvteTo.VimAutomation.ViCore.Impl.V1.Inventory;
using EvteTo.VimAutomation.ViCore.Types.V1;
using EvteTo.VimAutomation.ViCore.Types.V1.DatastoreManagement;
using EvteTo.VimAutomation.ViCore.Types.V1.ErrorHandling;
using EvteTo.VimAutomation.ViCore.Types.V1.Host.Networking;
using EvteTo.VimAutomation.ViCore.Types.V1.Inventory;
using EvteTo.VimAutomation.ViCore.Util10Ps.BaseCmdlet;
using EvteTo.VimAutomation.ViCore.Util10Ps.Provider;
using EvteToResources = EvteTo.VimAutomation.ViCore.Cmdlets.Resources;
using EvteTo.VimAutomation.ViCore.Interop.V1.Inventory;

namespace EvteTo.VimAutomation.ViCore.Cmdlets.Commands.Host
{
   /// <summary>
   /// <para type="synopsis">Creates a new datastore of a specific type on the given host.</para>
   /// <para type="description">The New-Datastore cmdlet creates a new datastore of a specific type on the given host.
   /// This allows for the creation of an NFS and a VMFS datastore by using the -Nfs and -Vmfs parameters accordingly.
   /// </para>
   /// </summary>
   /// <example>
   ///   <para>-------------------------- EXAMPLE 1 --------------------------</para>
   ///   <para>PS> New-Datastore -VMHost $vmHost -Name "dt140" -Nfs -NfsHost $nfsServer -Path "/root/space"</para>
   ///   <para>This command creates a new datastore of a type NFS. The datastore is created on the specified host with name 
   ///   "dt140" and with the specified NFS server, exporting a remote path /root/space. </para>
   /// </example>
   /// <example>
   ///   <para>-------------------------- EXAMPLE 2 --------------------------</para>
   ///   <para>PS> Get-VMHostDiskPartition -ScsiLun "mpx.vmhba0:C0:T0:L0" | Down | New-Datastore -Vmfs -Name "VMFSDatasore"</para>
   ///   <para>This command first find the SCSI LUN mpx.vmhba0:C0:T0:L0, then gets the corresponding disk partition from the first command.
   ///   The partition is passed to New-Datastore via a pipe and a VMFS datastore is created.</para>
   /// </example>
   [Cmdlet(VerbsCommon.New, EvteTo.VimAutomation.ViCore.Cmdlets.Commands.Host.Noun.Datastore, SupportsShouldProcess = true, 
      ConfirmImpact = ConfirmImpact.Medium)]
   [OutputType(typeof(Types.V1.DatastoreManagement.Datastore))]
   public class NewDatastore : EvteTo.VimAutomation.ViCore.Util10Ps.BaseCmdlet.BaseCmdlet
   {
      public NewDatastore()
      {
         this._opName = EvteToResources.Strings.Core_NewDatastore_OperationName;
      }

      #region Parameters

      /// <summary>
      /// <para type="description">Specifies the vCenter Server systems on which you want to run the cmdlet. If no value is passed to this parameter, the command runs on the default servers. If you have not connected to any servers, the command fails.</para>
      /// <para type="description">For more information about the default servers, see the description of Connect-VIServer.</para>
      /// </summary>
      [ObnArgumentTransformation(typeof(VIServer), Critical = true)]
      [Parameter]
      public VIServer[] Server
      {
         get { return this._server; }

         set { this._server = value; }
      }
      private VIServer[] _server;

      /// <summary>
      /// <para type="description">
      /// The ESX host in which the datastore should be created.
      /// </para>
      /// </summary>
      /// <remarks>
      /// The original parameter is named 'VMHost'.
      /// </remarks>
      [Alias("Host")]
      [ValidateNotNullOrEmpty]
      [Parameter(ValueFromPipeline = true, Position = 0)]
      [VmHostContextParameterAttribute]
      [Obsolete("This parameter no longer accepts multiple values.")]
      [ViParameter(Mandatory = true)]
      [ObnArgumentTransformation(typeof(Types.V1.Inventory.VMHost))]
      [ProviderContextAttribute]
      public Types.V1.Inventory.VMHost[] VMHost
      {
         get { return this._vmHost; }
         set 
         {
            // Passing more than one host still works but registers an obsolete warning. Every
            // element of the array is processed in DoWork.
            if (value != null && value.Length > 1)
            {
               this.RegisterObsoleteWarning(
                  string.Format(EvteToResources.Strings.Core_PassingMultipleValues_Obsolete, "VMHost", "New-Datastore"), true);
            }
            
            this._vmHost = value; 
         }
      }

      /// <summary>
      /// This starts as the default-host placeholder, so when -VMHost is omitted the base class can
      /// resolve the host from context.
      /// </summary>
      private Types.V1.Inventory.VMHost[] _vmHost = DefaultVmHostValue.ArrayInstance;

      /// <summary>
      /// <para type="description">
      /// Name of the new Datastore. The allowed length of the datastore name is 80 chars (including spaces). 
      /// If an ESX/ESXi host is managed by vCenter Server, then more than 80 chars can 
      /// be specified, but less than 42 remain after the vCenter Server managed host 
      /// decorates your datastore name.
      /// </para>
      /// </summary>
      [Parameter(Mandatory = true, Position = 1)]
      [ValidateNotNullOrEmpty]
      public string Name
      {
         get { return _name; }
         set { _name = value; }
      }
      private string _name;

      /// <summary>
      /// <para type="description">
      /// The path of a directory that is to be mounted on the host as a datastore. When creating a datastore from an existing VMFS file system, the path must be the accessible VMFS volume identifier in /vmfs/volumes.
      /// </para>
      /// </summary>
      [ParameterAttribute( ParameterSetName = "NFS", Mandatory = true)]
      [ParameterAttribute( ParameterSetName = "VMFS", Mandatory = true)]
      [ValidateNotNullOrEmpty]
      public string Path
      {
         get { return _path; }
         set { _path = value; }
      }
      private string _path;

      /// <summary>
      /// <para type="description">
      /// Indicates that an NFS datastore should be created.
      /// </para>
      /// </summary>
      [Parameter(ParameterSetName = "NFS")]
      public SwitchParameter Nfs
      {
         get { return _nfs; }
         set { _nfs = value; }
      }
      private SwitchParameter _nfs;

      /// <summary>
      ///  The name or the IP address of the NFS server.
      /// </summary>
      [Parameter(ParameterSetName = "NFS", Mandatory = true)]
      [ValidateNotNullOrEmpty]
      public string[] NfsHost
      {
         get { return _nfsHost; }
         set { _nfsHost = value; }
      }
      private string[] _nfsHost;

      /// <summary>
      ///  When true, specifies the username and password of the NFS account specifying a group with "read only" privileges group.
      /// </summary>
      [Parameter(ParameterSetName = "NFS")]
      public SwitchParameter ReadOnly
      {
         get { return _readOnly; }
         set { _readOnly = value; }
      }
      private bool _readOnly;

      /// <summary>
      /// <para type="description">
      /// False to use AUTH_SYS (AUTHentication SYStem) and True to use credentials such as users name and password such as Kerberos for authentication.
      /// </para>
      /// </summary>
      [Parameter(ParameterSetName = "NFS")]
      public SwitchParameter Kerberos
      {
         get { return _kerberos; }
         set { _kerberos = value; }
      }
      private bool _kerberos;

      /// <summary>
      /// <para type="description">
      /// Indicates that a VMFS datastore should be created.
      /// </para>
      /// </summary>
      [Parameter(ParameterSetName = "VMFS")]
      public SwitchParameter Vmfs
      {
         get { return _vmfs; }
         set { _vmfs = value; }
      }
      private SwitchParameter _vmfs;
      
      /// <summary>
      /// <para type="description">
      /// Block size to use for the creation of the new VMFS datastore in megabytes.
      /// Stored as it was passed by the user. 
      /// Default value: 1MB.        
      /// </para>
      /// </summary>
      [Parameter(ParameterSetName = "VMFS")]
      public Int32 BlockSizeMB
      {
         get { return _blockSizeMb; }
         set { _blockSizeMb = value; }
      }

      /// <summary>
      /// The default is 1 MB when -BlockSizeMB is not given. The value is passed to the host
      /// unchanged, with no unit conversion.
      /// </summary>
      private Int32 _blockSizeMb = 1;

      /// <summary>
      /// <para type="description">
      /// Specifies the version of the VMFS/NFS file system. 
      /// </para>
      /// </summary>
      [Parameter(ParameterSetName = "VMFS")]
      [Parameter(ParameterSetName = "NFS")]
      [Alias("Version")]
      public string FileSystemVersion
      {
         get { return _fileSystemVersion; }
         set { _fileSystemVersion = value; }
      }
      private string _fileSystemVersion;

      #endregion Parameters

      #region Overrides

      protected override Type[] AffectedObjectTypes
      {
         get { return new Type[] { typeof(VMHost) }; }
      }

      protected override void GetMoListFromCmdletParameter(out IList<sdkObjectCore> moList, out string parameterName, out bool isServerParameterObnOnly)
      {
         // Specifies a list of hosts using:
         //     - VMHost
         moList = Sdk.Util10.MoHelper.ConvertToVersion<sdkObjectCore>(_vmHost);
         // This name is used when errors refer to the parameter. It matches the "Host" alias
         // rather than "VMHost".
         parameterName = "Host";
         isServerParameterObnOnly = false;
      }

      protected override List<TaskInterop> DoWork(VIAutomation client, List<VIObjectCoreInterop> moList)
      {
         List<VMHostInterop> hostList = CommonUtil.DowncastList<VIObjectCoreInterop, VMHostInterop>(moList);
         string actionCaption = EvteToResources.Strings.Core_NewDatastore_DoWork_ActionCaption;

         foreach (VMHostInterop item in hostList)
         {
            // This is reset to null for each host. Null means no version was requested, and the
            // service calls below receive that null.
            Version fileSystemVersion = null;

            // Request to create a datastore with a specific file system version:
            if (!String.IsNullOrEmpty(FileSystemVersion))
            {
               // Parse the version parameter:
               switch (this.ParameterSetName)
               {
                  case VMFS_PARAMETER_SET:
                     fileSystemVersion = GetVmfsVersionFromString(FileSystemVersion);
                     break;
                  case NFS_PARAMETER_SET:
                     fileSystemVersion = GetNfsVersionFromString(FileSystemVersion);
                     break;
               }

               try
               {
                  // Validate that the requested version is supported by the host
                  SharedParameterHelper.AssertFileSystemVersionIsSupportedByHost(fileSystemVersion, item, this.ParameterSetName);
               }
               catch (InvalidArgument e)
               {
                  // This is a "NonCritical" exception. Therefore - report it and continue to the 
                  // next host:
                  CoreServiceFactory.CoreService.ErrorService.ProcessError(e);
                  // A failed check affects only this host: the error is reported and the loop
                  // moves on to the next host without prompting.
                  continue;
               }
            }

            // Assert the block size is OK
            if (ParameterSetName == VMFS_PARAMETER_SET)
            {
               try
               {
                  SharedParameterHelper.AssertBlockSizeIsSupportedByHost(_blockSizeMb, item);
               }
               catch (InvalidArgument e)
               {
                  // This is a "NonCritical" exception. Therefore - report it and continue to the 
                  // next host:
                  CoreServiceFactory.CoreService.ErrorService.ProcessError(e);
                  continue;
               }
            }
            else if (ParameterSetName == NFS_PARAMETER_SET)
            {
               // Assert the authentication method:
               try
               {
                  // Without -Kerberos the method is NOT_SET, not an explicit AUTH_SYS value, and
                  // the helper checks that against the requested version.
                  AuthenticationMethod authenticationMethod = _kerberos ? AuthenticationMethod.KERBEROS : 
                                                                          AuthenticationMethod.NOT_SET;
                  SharedParameterHelper.AssertAuthenticationMethodIsSupportedByFileSystem(fileSystemVersion, authenticationMethod);

                  // Checks -NfsHost against the requested NFS version, for example whether more
                  // than one server may be given.
                  SharedParameterHelper.AssertRemoteHostForNfsFileSystem(fileSystemVersion, _nfsHost);
               }
               catch (InvalidArgument e)
               {
                  // This is a "NonCritical" exception. Therefore - report it and continue to the 
                  // next host:
                  CoreServiceFactory.CoreService.ErrorService.ProcessError(e);
                  continue;
               }
            }
            
            // Process the new datastore operation: 
            string actionMessage = string.Format(EvteToResources.Strings.Core_NewDatastore_DoWork_ActionMessage, this._opName, item.Name);
            // The prompt is per host and comes only after every validation has passed, so hosts
            // that fail a check are never offered for confirmation.
            if (ShouldProcess(actionMessage, actionMessage, actionCaption))
            {
               DatastoreInterop datastoreInterop = null;

               if (ParameterSetName == NFS_PARAMETER_SET)
               {
                  datastoreInterop = client.StorageService.NewNfsDatastore(item, _name, _nfsHost, _path, _readOnly, _kerberos, fileSystemVersion);                  
               }
               else if (ParameterSetName == VMFS_PARAMETER_SET)
               {
                  datastoreInterop = client.StorageService.NewVmfsDatastore(item, _name, _path, _blockSizeMb, fileSystemVersion);
               }

               // This writes whatever the branch produced. If neither parameter set matched, that
               // is null.
               this.WriteObject(datastoreInterop);
            }
         }

         // Datastores are created synchronously inside the loop, so no tasks are handed back for
         // the base class to wait on.
         return new List<TaskInterop>() { };
      }

      #endregion Overrides

      #region Private methods/properties

      private const string NFS_PARAMETER_SET = "NFS";
      private const string VMFS_PARAMETER_SET = "VMFS";

      /// <summary>
      /// Return a 'Version' object containing the parsed major value for VMFS, with a minor value of 0.
      /// </summary>
      /// <param name="fileSystemVersion">String representing the file system version as a whole number</param>
      /// <returns>Parsed Version object if parsing was successful, null if input was invalid.</returns>
      private static Version GetVmfsVersionFromString(string fileSystemVersion)
      {
         Version _fileSystemVersion;
         int tempValue;

         // Only a whole number is accepted. For example "5" gives version 5.0, while "5.1" fails
         // to parse and gives null.
         if (Int32.TryParse(fileSystemVersion, out tempValue))
         {
            // Create the new Version object (using the specified value):
            _fileSystemVersion = new Version(tempValue, 0);           
         }
         else
         {
            // Failed to parse:
            _fileSystemVersion = null;
         }

         return _fileSystemVersion;
      }

      private static Version GetNfsVersionFromString(string fileSystemVersion)
      {
         Version _fileSystemVersion;
         int tempValue;

         // A dotted form is tried first, so "4.1" gives 4.1. A bare number such as "3" makes
         // Version.TryParse fail, and the fallback then gives 3.0. Any other text gives null.
         if (!Version.TryParse(fileSystemVersion, out _fileSystemVersion))
         {
            if (Int32.TryParse(fileSystemVersion, out tempValue))
            {
               // Create the new Version object (using the specified value):
               _fileSystemVersion = new Version(tempValue, 0);
            }
            else
            {
               // Failed to parse:
               _fileSystemVersion = null;
            }
         }

         return _fileSystemVersion;
      }

      #endregion
   }

   /// <summary>
   /// <para type="synopsis">Creates a virtual port group on a virtual switch.</para>
   /// <para type="description">The New-VirtualPortGroup cmdlet creates a virtual port group on a virtual switch.
   /// </para>
   /// </summary>
   /// <example>
   ///   <para>-------------------------- EXAMPLE 1 --------------------------</para>
   ///   <para>PS> Get-VirtualSwitch -Name "vSwitch0" | New-VirtualPortGroup -Name "PortGroup0"</para>
   ///   <para>Creates a virtual port group named "PortGroup0" on the virtual switch named "vSwitch0".</para>
   ///   <para>-------------------------- EXAMPLE 2 --------------------------</para>
   ///   <para>PS> New-VirtualPortGroup -VirtualSwitch (Get-VirtualSwitch -Name "vSwitch0" ) -Name "PortGroup0" -Server $global:DefaultVIServer</para>
   ///   <para>Creates a virtual port group named "PortGroup0" on the virtual switch named "vSwitch0".</para>
   /// </example>
   [Cmdlet(
      VerbsCommon.New,
      EvteTo.VimAutomation.ViCore.Cmdlets.Commands.Host.Noun.VirtualPortGroup,
      SupportsShouldProcess = true,
      ConfirmImpact = ConfirmImpact.Medium
      )]
   [OutputType(typeof(VirtualPortGroup))]
   public class NewVirtualPortGroup : EvteTo.VimAutomation.ViCore.Util10Ps.BaseCmdlet.BaseCmdlet
   {
      public NewVirtualPortGroup()
      {
         this._opName = ResourceHelper.ResourceService.GetString("Core_NewVirtualPortGroup_Ctor_OperationName");
      }
      
      #region Parameters

      /// <summary>
      /// <para type="description">Name of the virtual port group to create.</para>
      /// </summary>
      [Parameter(Position = 0, Mandatory = true)]
      [ValidateNotNullOrEmpty]
      public string Name
      {
         get { return this._name; }

         set { this._name = value; }
      }
      private string _name;

      /// <summary>
      /// <para type="description">Virtual switch to add the connection to.</para>
      /// </summary>
      [ObnArgumentTransformation(typeof(VirtualSwitch))]
      [ValidateNotNullOrEmpty]
      [Parameter(Position = 1, ValueFromPipeline = true)]
      [ViParameter(Mandatory = true)]
      public VirtualSwitch VirtualSwitch
      {
         get { return this._virtualSwitch; }

         set { this._virtualSwitch = value; }
      }
      private VirtualSwitch _virtualSwitch;
      
      /// <summary>
      /// <para type="description">VLan Id that identifies the VLAN. Valid values are between 1 and 4096.</para>
      /// <para type="description">Setting the value to 4095, enables the VMkernel
      /// VLAN trunk range from 0 through 4094.</para>
      /// <para type="description">0 indicates no VLAN.</para>
      /// </summary>
      [Parameter]
      public int VLanId
      {
         get { return this._vLanId; }

         set { this._vLanId = value; }
      }
      private int _vLanId;

      /// <summary>
      /// <para type="description">Specifies the vCenter Server systems on which you want to run the cmdlet. If no value is passed to this parameter, the command runs on the default servers. If you have not connected to any servers, the command fails.</para>
      /// <para type="description">For more information about the default servers, see the description of Connect-VIServer.</para>
      /// </summary>
      [ObnArgumentTransformation(typeof(VIServer), Critical = true)]
      [Parameter]
      public VIServer[] Server
      {
         get { return this._server; }

         set { this._server = value; }
      }
      private VIServer[] _server;

      #endregion Parameters

      #region Overrides
      
      protected override Type[] AffectedObjectTypes
      {
         get { return null; }
      }

      protected override void GetMoListFromCmdletParameter(out IList<sdkObjectCore> moList, out string parameterName, out bool isServerParameterObnOnly)
      {
         // Only one switch is wrapped, so moList[0] in DoWork is that switch.
         moList = new sdkObjectCore[]
         {
            MoHelper.ConvertToVersion<sdkObjectCore>(this.VirtualSwitch),
         };
         parameterName = "VirtualSwitch";
         isServerParameterObnOnly = false;
      }

      public override List<sdkConnection> ConnectionListFromParameter
      {
         get { return GetConnectionListFromParameter(Server); }
      }

      protected override List<TaskInterop> DoWork(EvteTo.VimAutomation.ViCore.Interop.V1.VIAutomation client,
                                                  List<VIObjectCoreInterop> moList)
      {
         // The resource key belongs to the customization spec command; the operation name is
         // formatted into it.
         string actionMessage = string.Format(ResourceHelper.ResourceService.GetString("Core_NewCustomizationSpec_DoWork_ActionMessage"), this._opName);
         if (ShouldProcess(actionMessage, actionMessage, ResourceHelper.ResourceService.GetString("Core_NewVirtualPortGroup_DoWork_ActionCaption")))
         {
            // Passing true enumerates the result, so if the service returns a collection each port
            // group goes into the pipeline separately.
            this.WriteObject(client.VirtualNetworkService.NewVirtualPortGroup((EvteTo.VimAutomation.ViCore.Interop.V1.Host.Networking.VirtualSwitchInterop)moList[0], this.Name, this.VLanId), true);
         }
         return new List<TaskInterop>(){};
      }
      #endregion Overrides
   }


   /// <summary>
   /// <para type="synopsis">Creates a virtual switch.</para>
   /// <para type="description">The New-VirtualSwitch cmdlet creates a vSphere virtual switch.
   /// This cmdlet allows for the creation of a standard switch. A standard switch creates a vSphere virtual switch."
   ///</para>
   ///</summary>

   ///<example>
   ///  <code>C:\PS>-------------------------- EXAMPLE 1 --------------------------
   /// C:\PS> New-VirtualSwitch -VMHost host1.domain.com -Name vSwitch1 -NumPorts 128</code>
   ///  <para>Creates a new virtual switch with 128 ports attached to the host1.domain.com host.</para>
   ///</example>
   ///  
   ///<example>
   ///  <code>C:\PS>-------------------------- EXAMPLE 2 --------------------------
   /// C:\PS> New-VirtualSwitch -VMHost (Get-VMHost -Name host1.domain.com) -Nic (Get-VMHostNetworkAdapter -VMHost (Get-VMHost -Name host1.domain.com) -Physical) -Name vSwitch1 -NumPorts 128</code>
   ///  <para>Creates a new virtual switch with 128 ports attached to both the specified physical NICs.</para>
   ///</example>
   [Cmdlet(VerbsCommon.New, EvteTo.VimAutomation.ViCore.Cmdlets.Commands.Host.Noun.VirtualSwitch, SupportsShouldProcess = true, 
      ConfirmImpact = ConfirmImpact.Low)]
   [OutputType(typeof(VirtualSwitch))]
   public class NewVirtualSwitch : EvteTo.VimAutomation.ViCore.Util10Ps.BaseCmdlet.BaseCmdlet
   {
      public NewVirtualSwitch()
      {
         this._opName = EvteToResources.Strings.Core_NewVirtualSwitch_OperationName;
         // NumPorts and Mtu are excluded from parameter backup. The "specified" flags below carry
         // their meaning, and a restored default value would look like an explicit 0.
         this._parameterBackupHelper.SetPropertySkipList("NumPorts", "Mtu");
      }

      #region Parameters

      /// <summary>
      /// <para type="description">
      /// Host to which the virtual switch should be added.
      /// </para>
      /// </summary>
      [ValidateNotNull]
      [ProviderContext]
      [Parameter(ValueFromPipeline = true, Position = 0)]
      [VmHostContextParameter()]
      [ObnArgumentTransformation(typeof(Types.V1.Inventory.VMHost))]
      [Alias("Host")]
      [ViParameter(Mandatory = true)]
      public Types.V1.Inventory.VMHost VMHost
      {
         get { return this._host; }
         set { this._host = value; }
      }
      private Types.V1.Inventory.VMHost _host = DefaultVmHostValue.Instance;
      
      /// <summary>
      /// <para type="description">Name of the virtual switch to create.</para>
      /// </summary>
      [Parameter(Mandatory = true, Position = 1)]
      [ValidateNotNullOrEmpty]
      public string Name
      {
         get { return this._name; }

         set { this._name = value; }
      }
      private string _name;
      
       /// <summary>
       ///  <para type="description">Number of ports on the virtual switch. Set this to a value less than 128
       ///  if the default (128) uses more memory than you need. If the value reaches 1024, you need to restart the host in order for the change	
	   /// to take effect.
       ///  </para>	
       ///  </summary>
      [Parameter(Position = 2)]
      public int NumPorts
      {
         get { return this._numPorts; }

         set
         {
            this._numPorts = value;
            // The flag records that the user supplied a value, so an explicit 0 can be told apart
            // from omission. Omission sends null, which lets the host pick its own default.
            this._numPortsSpecified = true;
         }
      }
      private int _numPorts;
      private bool _numPortsSpecified;

      /// <summary>
      /// <para type="description">Start of a physical NIC address range to link to the virtual switch.</para>
      /// </summary>
      [ObnArgumentTransformation(typeof(Types.V1.Host.Networking.Nic.PhysicalNic), ContextPrincipalName = "VMHost")]
      [Parameter(Position = 3)]
      [ValidateNotNullOrEmpty]
      public Types.V1.Host.Networking.Nic.PhysicalNic[] Nic
      {
         get { return this._nic; }

         set { this._nic = value; }
      }
      private Types.V1.Host.Networking.Nic.PhysicalNic[] _nic;

      /// <summary>
      /// <para type="description">Specifies the maximum transmission unit (MTU). The maximum MTU is 9000 bytes.</para>
      /// </summary>
      [ValidateRange(1, Int32.MaxValue)]
      [ValidateNotNullOrEmpty]
      [Parameter(Position = 4)]
      public int Mtu
      {
         get { return this._mtu; }

         set
         {
            this._mtu = value;
            this._mtuSpecified = true;
         }
      }
      private int _mtu;
      private bool _mtuSpecified;
      
     /// <summary>
      /// <para type="description">Specifies the vCenter Server systems on which you want to run the cmdlet. If no value is passed to this parameter, the command runs on the default servers. If you have not connected to any servers, the command fails.</para>
      /// <para type="description">For more information about the default servers, see the description of Connect-VIServer.</para>
      /// </summary>
      [ObnArgumentTransformation(typeof(VIServer), Critical = true)]
      [Parameter]
      public VIServer[] Server
      {
         get { return this._server; }

         set { this._server = value; }
      }
      private VIServer[] _server;

      #endregion Parameters

      #region Overrides
      
      protected override Type[] AffectedObjectTypes
      {
         get { return new Type[] { typeof(VMHost) }; }
      }

      protected override void GetMoListFromCmdletParameter(out IList<sdkObjectCore> moList, out string parameterName, out bool isServerParameterObnOnly)
      {
         moList = new sdkObjectCore[] 
         {
            MoHelper.ConvertToVersion<sdkObjectCore>(_host)	
         };
         parameterName = "VMHost";
         // True marks -Server as being used only to resolve the host by name.
         isServerParameterObnOnly = true;
      }

      protected override List<TaskInterop> DoWork(VIAutomation client, List<VIObjectCoreInterop> moList)
      {
         String actionMessage = String.Format(EvteToResources.Strings.Core_NewVirtualSwitch_DoWork_ActionMessage,
                                _opName, this._host.Name, this._name);

         string actionCaption = EvteToResources.Strings.Core_NewVirtualSwitch_DoWork_ActionCaption;
         if (ShouldProcess(actionMessage, actionMessage, actionCaption))
         {
            // Convert the pNIC objects array to pNIC names array:
            List<string> nicNames = null;
            // Null or empty -Nic sends null, so no uplinks are attached.
            if (_nic != null && _nic.Length > 0)
            {              	
               nicNames = new List<string>(_nic.Length);
               foreach (var nic in _nic)
               {
                  // Duplicate NIC names are removed while first-seen order is kept. For example
                  // [vmnic0, vmnic1, vmnic0] becomes [vmnic0, vmnic1].
                  if (!nicNames.Contains(nic.Name))
                  {
                     nicNames.Add(nic.Name);
                  }
               }
            }

            // Invoke the service:
            var virtualSwitch = moList[0].Client.VirtualNetworkService.NewVirtualSwitch((VMHostInterop)moList[0], this._name,
                                                                _numPortsSpecified ? (int?)_numPorts : null,
                                                                nicNames != null ? nicNames.ToArray() : null,
                                                                _mtuSpecified ? (int?)_mtu : null);

            this.WriteObject(virtualSwitch);
         }
         return new List<TaskInterop>(){};
      }
      #endregion Overrides

   }

}
