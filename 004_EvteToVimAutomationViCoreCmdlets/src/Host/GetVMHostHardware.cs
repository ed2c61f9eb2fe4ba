using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Management.Automation;
using EvteTo.VimAutomation.Sdk.Util10;
using EvteTo.VimAutomation.Sdk.Util10Ps.BaseCmdlet;
using EvteTo.VimAutomation.ViCore.Interop.V1;
using EvteTo.VimAutomation.ViCore.Interop.V1.Inventory;
using EvteTo.VimAutomation.ViCore.Interop.V1.Task;
using EvteTo.VimAutomation.ViCore.Types.V1;
using EvteTo.VimAutomation.ViCore.Types.V1.Host;
using EvteTo.VimAutomation.ViCore.Types.V1.Inventory;

namespace EvteTo.VimAutomation.ViCore.Cmdlets.Commands.Host
{
   /// <summary>
   /// <para type="synopsis">Gets a VMHostHardware object.</para>
   /// </summary>
   ///
   /// <para type="description">The Get-VMHostHardware cmdlet returns information about a host's hardware.</para>
   ///
   /// <para type="note">If multiple servers are provided the data gathering job is started in 
   /// parallel. The -WaitForAllData parameter may be used to wait for completion of the gathering 
   /// for all servers.</para>
   ///
   /// <example>
   /// <code>PS C:\> Get-VMHostHardware</code>
   /// <para>Lists hardware information for all hosts.</para>
   /// </example>
   /// <example>
   /// <code>PS C:\> $esxInfo = Get-VMHost $host1 | Get-VMHostHardware</code>
   /// <para>Gets the hardware information of host $host1.</para>
   /// </example>
   /// <example>
   /// <code>PS C:\> $esxInfo = Get-VMHost 192.0.0.1 | Get-VMHostHardware</code>
   /// <para>Gets the hardware information of host with name 192.0.0.1.</para>
   /// </example>
   [Cmdlet(VerbsCommon.Get, "VMHostHardware", DefaultParameterSetName = DEFAULT_PARAMETER_SET)]
   [OutputType(typeof(VMHostHardware))]
   public class GetVMHostHardware : EvteTo.VimAutomation.ViCore.Util10Ps.BaseCmdlet.BaseCmdlet
   {
      private const string DEFAULT_PARAMETER_SET = "Default";
      private const string GET_BY_ID_PARAMETER_SET = "GetById";
      private VIServer[] _server;

      [ViParameter(Mandatory = true)]
      [Parameter(ParameterSetName = GET_BY_ID_PARAMETER_SET)]
      public string[] Id { get; set; }

      /// <summary>
      /// <para type="description">The target object to query. </para>
      /// </summary>
      [ViParameter(Critical = true)]
      [Parameter(
          ParameterSetName = DEFAULT_PARAMETER_SET,
          Mandatory = false,
          ValueFromPipeline = true,
          ValueFromPipelineByPropertyName = false)]
      [ObnArgumentTransformation(
          typeof(VMHost),
          Critical = true)]
      public VMHost[] VMHost { get; set; }

      /// <summary>
      /// <para type="description">Specifies if the cmdlet should wait for gathering the data from all servers before returning it.
      /// </para>
      /// </summary>
      [Parameter]
      public SwitchParameter WaitForAllData { get; set; }

      /// <summary>
      /// <para type="description">
      /// If this parameter is set the default CA certificate check is disabled.
      /// </para>
      /// </summary>
      [Parameter]
      public SwitchParameter SkipCACheck { get; set; }

      /// <summary>
      /// <para type="description">
      /// If this parameter is set the default CN certificate check is disabled.
      /// </para>
      /// </summary>
      [Parameter]
      public SwitchParameter SkipCNCheck { get; set; }

      /// <summary>
      /// <para type="description">
      /// If this parameter is set it disables revocation checking on the server certificate.
      /// </para>
      /// </summary>
      [Parameter]
      public SwitchParameter SkipRevocationCheck { get; set; }

      /// <summary>
      /// <para type="description">
      /// If this parameter is set the the server certificate will not be checked for trust, valid time, common name and revocation status.
      /// </para>
      /// </summary>
      [Parameter]
      public SwitchParameter SkipAllSslCertificateChecks { get; set; }

      [ObnArgumentTransformation(typeof(VIServer), Critical = true)]
      [Parameter]
      public VIServer[] Server
      {
         [DebuggerStepThrough]
         get { return _server; }
         [DebuggerStepThrough]
         set { _server = value; }
      }

      /// <summary>
      /// Constructor.
      /// </summary>
      public GetVMHostHardware()
      {
         // Ids are kept in full rather than simplified, which matters because DoWork extracts the
         // VMHost part from each Id itself.
         _uidDispatchHelper.SimplifyIds = false;
      }

      /// <summary>
      /// Null means no object type is named as affected, since the cmdlet only reads data.
      /// </summary>
      protected override Type[] AffectedObjectTypes
      {
         get { return null; }
      }

      protected override void GetMoListFromCmdletParameter(out IList<EvteTo.VimAutomation.Sdk.Interop.V1.VIObjectCoreInterop> moList, out string parameterName, out bool isServerParameterObnOnly)
      {
         moList = EvteTo.VimAutomation.Sdk.Util10.MoHelper.ConvertToVersion<EvteTo.VimAutomation.Sdk.Interop.V1.VIObjectCoreInterop>(VMHost);
         parameterName = "VMHost";
         // The VMHost objects are resolved on their own servers; Server is only used for name
         // lookup.
         isServerParameterObnOnly = true;
      }

      /// <summary>
      /// Main processing method.
      /// client retrieved by GetOrCreateVICoreServiceClient method is used for service communication.
      /// </summary>
      protected override List<TaskInterop> DoWork(VIAutomation client, List<VIObjectCoreInterop> moList)
      {
         var mos = new List<VMHostInterop>();

         // Get all hosts and filter by id
         if (ParameterSetName == GET_BY_ID_PARAMETER_SET)
         {
            // Each Id is reduced to its VMHost relative value before the lookup. A null Id passes
            // null, which the service call receives as no id filter.
            IList<string> rdnIds = Id == null ? (IList<string>)null : new List<string>(Id.Select(id => EvteTo.VimAutomation.Sdk.Types.V1.DistinguishedName.GetRdnValue(id, "VMHost")));
            mos = client.InventoryService.GetVMHost(rdnIds, null, null, true, null, null, null, null, null);
         }
         else
         {
            // When no hosts came from the parameter or pipeline, all hosts on the client are
            // fetched instead.
            mos = moList != null ?
               CommonUtil.DowncastList<VIObjectCoreInterop, VMHostInterop>(moList) :
               client.InventoryService.GetVMHost(null, null, null, true, null, null, null, null, null);
         }

         // The session's invalid-certificate setting counts as well: when it is Ignore, all three
         // checks below are skipped even without any Skip switch.
         var invalidCertAction = ViCoreServiceFactory.ViCoreService.GetViToolkitConfiguration(ConfigurationScope.Session)[0].InvalidCertificateAction;
         var ignoreCertificateErrors = invalidCertAction == BadCertificateAction.Ignore;

         // Each check is skipped when its own switch is set, when SkipAllSslCertificateChecks is
         // set, or when the session ignores bad certificates. WaitForAllData is passed on so the
         // service decides whether to return before every server has finished.
         foreach (var data in client.SystemManagementService.GetVMHostHardware(mos, (bool)this.WaitForAllData, (bool)this.SkipCACheck || (bool)this.SkipAllSslCertificateChecks || ignoreCertificateErrors, (bool)this.SkipCNCheck || (bool)this.SkipAllSslCertificateChecks || ignoreCertificateErrors, (bool)this.SkipRevocationCheck || (bool)this.SkipAllSslCertificateChecks || ignoreCertificateErrors))
         {
            WriteObject(data);
         }
         // Results are written directly, so no tasks are returned to the base cmdlet.
         return null;
      }

      protected override void EndProcessingErrorHandled()
      {
         // Reports an error for any requested Id that produced no output; runs before the base
         // step so it is raised within this cmdlet's end processing.
         _outputHelper.ReportErrorIfNotFound(Id, typeof(EvteTo.VimAutomation.Sdk.Types.V1.VIObject).GetProperty("Id"));

         base.EndProcessingErrorHandled();
      }
   }
}
