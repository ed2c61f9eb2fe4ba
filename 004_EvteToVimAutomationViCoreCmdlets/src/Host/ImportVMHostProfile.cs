using System;
using System.Collections.Generic;
using System.IO;
using System.Management.Automation;
using EvteTo.VimAutomation.Sdk.Interop.V1;
using EvteTo.VimAutomation.Sdk.Util10.ErrorHandling;
using EvteTo.VimAutomation.Sdk.Util10Ps.BaseCmdlet;
using EvteTo.VimAutomation.ViCore.Cmdlets.Resources;
using EvteTo.VimAutomation.ViCore.Interop.V1;
using EvteTo.VimAutomation.ViCore.Interop.V1.Inventory;
using EvteTo.VimAutomation.ViCore.Interop.V1.Task;
using EvteTo.VimAutomation.ViCore.Types.V1;
using EvteTo.VimAutomation.ViCore.Types.V1.ErrorHandling;
using EvteTo.VimAutomation.ViCore.Types.V1.Host.Profile;
using EvteTo.VimAutomation.ViCore.Util10Ps.BaseCmdlet;
using sdkConnection = EvteTo.VimAutomation.Sdk.Types.V1.VIConnection;
using sdkObjectCore = EvteTo.VimAutomation.Sdk.Interop.V1.VIObjectCoreInterop;
using VIObjectCoreInterop = EvteTo.VimAutomation.ViCore.Interop.V1.VIObjectCoreInterop;
using VMHostInterop=EvteTo.VimAutomation.ViCore.Interop.V1.Inventory.VMHostInterop;
using VMHostImpl = EvteTo.VimAutomation.ViCore.Impl.V1.Inventory.VMHostImpl;
using VMHost = EvteTo.VimAutomation.ViCore.Types.V1.Inventory.VMHost;
namespace EvteTo.VimAutomation.ViCore.Cmdlets.Commands.Host
{
   /// <summary>
   /// <para type="synopsis">Imports host profiles from files.</para>
   /// <para type='description'>The Import-VMHostProfile cmdlet imports host profiles from files. 
   /// The host profiles are exported by the Export-VMHostProfile cmdlet.
   /// </para>
   /// </summary>
   /// <example>
   ///   <para>-------------------------- EXAMPLE 1 --------------------------</para>
   ///   <para>PS> Import-VMHostProfile -Profile_23f7376b7e3489a4df456fb027bf1168.vpf profile "host_profile_1"</para>
   ///   <para>Imports the exported host profile in "profile_23f7376b7e3489a4df456fb027bf1168.vpf" from current folder and names it 'host_profile_1'.</para>
   /// </example>
   [Cmdlet(VerbsData.Import, "VMHostProfile", SupportsShouldProcess = true, ConfirmImpact = ConfirmImpact.Low)]
   [OutputType(typeof(VMHostProfile))]
   public class ImportVMHostProfile : EvteTo.VimAutomation.ViCore.Util10Ps.BaseCmdlet.BaseCmdlet
   {
      #region Parameters

      /// <summary>
      /// <para type="description">Specifies an absolute or relative filepath to a host profile</para>
      /// </summary>
      [ValidateNotNullOrEmpty]
      [Parameter(Position = 0, Mandatory = true)]
      public string FilePath
      {
         get { return _filePath; }
         set { _filePath = value; }
      }
      private string _filePath;

      /// <summary>
      /// <para type="description">Specifies a name for the imported profile</para>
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
      /// <para type="description">The ESX host that should be used as a reference for the 
      /// Configured Hosts/Clusters restriction of the imported Host Profile.</para>
      /// </summary>
      [ObnArgumentTransformation(typeof(VMHost))]
      [ValidateNotNullOrEmpty]
      [Parameter(Position = 2, ValueFromPipeline = true)]
      public VMHost ReferenceHost
      {
         get { return _referenceHost; }
         set { _referenceHost = value; }
      }
      private VMHost _referenceHost;

      /// <summary>
      /// <para type="description">Specifies a detailed description</para>
      /// </summary>
      [Parameter]
      [ValidateNotNullOrEmpty]
      public string Description
      {
         get { return _description; }
         set { _description = value; }
      }

      private string _description;

      /// <summary>
      /// <para type="description">Specifies the vCenter Server systems on which you want to run the cmdlet. If no value is passed to this parameter, the command runs on the default servers. If you have not connected to any servers, the command fails.</para>
      /// <para type="description">For more information about the default servers, see the description of Connect-VIServer.</para>
      /// </summary>
      [ObnArgumentTransformation(typeof(VIServer), Critical = true)]
      [Parameter(ValueFromPipeline = true)]
      public VIServer[] Server
      {
         get { return _server; }
         set { _server = value; }
      }
      private VIServer[] _server;

      #endregion Parameters

      #region Overrides

      /// <summary>
      /// The target connections come only from -Server, since this command has no inventory object
      /// that would identify the server.
      /// </summary>
      public override List<sdkConnection> ConnectionListFromParameter 
      {
         get { return GetConnectionListFromParameter(_server); }
      }

      protected override Type[] AffectedObjectTypes
      {
         get { return null; }
      }

      protected override List<TaskInterop> DoWork(VIAutomation client, List<VIObjectCoreInterop> moList)
      {
         string actionCaption = Strings.Core_ImportVMHostProfile_DoWork_ActionCaption;
         string actionMessage = string.Format(Strings.Core_ImportVMHostProfile_DoWork_ActionMessage, _filePath);
         // Declining the prompt, or running with -WhatIf, returns an empty task list before any
         // file is read or any server call is made.
         if (!ShouldProcess(actionMessage, actionMessage, actionCaption))
         {
            return new List<TaskInterop>() { };
         }

         try
         {
            VMHostProfile profile;
            {
               // The path is resolved against the session's current PowerShell location, not the
               // process working directory, so a relative path such as "profile.vpf" names a file
               // in the folder shown at the prompt.
               string absolutePath = EvteTo.VimAutomation.ViCore.Util10Ps.SharedParameterHelper.GetAbsoluteFilePath(this.SessionState.Path, this._filePath);
               // ReferenceHost is optional; when it is not given, the conversion receives null and
               // the import runs without a reference host.
               VMHostInterop referenceHost = Sdk.Util10.MoHelper.ConvertToVersion<VMHostInterop>(_referenceHost);
               profile = client.SystemManagementService.ImportVMHostProfile(absolutePath, _name, _description, referenceHost);
            }
            WriteObject(profile);
         }
         catch (ManagedObjectNotFound e)
         {
            _messageHelper.WriteNonTerminatingError(e);
         }
         // VimApi exceptions
         catch (DuplicateName)
         {
            throw;
         }
         catch (InvalidName)
         {
            throw;
         }
         catch (RuntimeFault)
         {
            throw;
         }
         catch (IOException e)
         {
            throw ExceptionHelper.MakeDistributedTerminatingError(e);
         }
         catch (Sdk.Types.V1.ErrorHandling.VimException.VimException e)
         {
            _messageHelper.WriteNonTerminatingError(e);
         }

         // Every path returns an empty task list, because the import completes inside DoWork and
         // there is no task for the base class to wait on.
         return new List<TaskInterop>() { };
      }

      #endregion Overrides 

   }
}
