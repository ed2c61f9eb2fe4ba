/*
 * Defines the Get-ContentLibraryItem cmdlet, which selects content library items either by Id or,
 * in the default parameter set, by Name and ItemType, optionally restricted to given servers. The
 * cmdlet holds only the parameters. As a ParallelConnectionExecutor, it builds a
 * GetContentLibraryItemWorker for a connection in CreateWorker and hands over the parameter
 * values, and WriteOutput writes results to the pipeline. After processing,
 * EndProcessingErrorHandled passes the Name and Id values to the output helper before base end
 * processing.
 */
using System;
using System.Collections.Generic;
using System.Management.Automation;
using System.Reflection;
using EvteTo.VimAutomation.Common;
using EvteTo.VimAutomation.Sdk.Types.V1;
using EvteTo.VimAutomation.Sdk.Types.V1.ErrorHandling.VimException;
using EvteTo.VimAutomation.Sdk.Interop.V1;
using EvteTo.VimAutomation.Sdk.Util10;
using EvteTo.VimAutomation.Sdk.Util10.ErrorHandling;
using EvteTo.VimAutomation.Sdk.Util10Ps.BaseCmdlet;
using EvteTo.VimAutomation.ViCore.Interop.V1;
using EvteTo.VimAutomation.ViCore.Interop.V1.ContentLibrary;
using EvteTo.VimAutomation.ViCore.Interop.V1.Service;
using EvteTo.VimAutomation.ViCore.Interop.V1.Task;
using EvteTo.VimAutomation.ViCore.Types.V1;
using EvteTo.VimAutomation.ViCore.Types.V1.ContentLibrary;
using EvteTo.VimAutomation.ViCore.Util10Ps.BaseCmdlet;
using EvteTo.VimAutomation.ViCore.Util10;
using VIObjectCoreInterop = EvteTo.VimAutomation.ViCore.Interop.V1.VIObjectCoreInterop;
using CmdletWorker = EvteTo.VimAutomation.Sdk.Util10Ps.BaseCmdlet.CmdletWorker;
using BaseCmdlet = EvteTo.VimAutomation.ViCore.Util10Ps.BaseCmdlet.BaseCmdlet;

namespace EvteTo.VimAutomation.ViCore.Cmdlets.Commands
{
   /// <summary>
   /// Gets content library item objects.
   /// </summary>
   [Cmdlet(VerbsCommon.Get, "ContentLibraryItem", ConfirmImpact = ConfirmImpact.None,
      DefaultParameterSetName = DEFAULT_PARAMETER_SET)]
   [OutputType(typeof(ContentLibraryItem))]
   public class GetContentLibraryItem : BaseCmdlet, ParallelConnectionExecutor
   {
      #region Private consts

      /// <summary>
      /// The parameter set names. Id belongs to ById only, while Name and ItemType belong to
      /// Default, so Id cannot be combined with the other two filters.
      /// </summary>
      private const string DEFAULT_PARAMETER_SET = "Default";
      private const string ID_PARAMETER_SET = "ById";

      #endregion

      #region Cmdlet parameters

      /// <summary>
      /// Id is required in the ById set. Null or empty arrays and elements are rejected before the
      /// cmdlet runs.
      /// </summary>
      [ValidateNotNullOrEmpty()]
      [Parameter(ParameterSetName = ID_PARAMETER_SET, Mandatory = true)]
      public string[] Id { get; set; }

      /// <summary>
      /// Name can be given positionally and is optional, so the Default set can run with no filters
      /// at all.
      /// </summary>
      [ValidateNotNullOrEmpty()]
      [Parameter(Position = 0, ParameterSetName = DEFAULT_PARAMETER_SET)]
      public string[] Name { get; set; }

      [ValidateNotNullOrEmpty()]
      [Parameter(ParameterSetName = DEFAULT_PARAMETER_SET)]
      public string[] ItemType { get; set; }

      /// <summary>
      /// Accepts VIServer instances.
      /// </summary>
      [Parameter]
      [ObnArgumentTransformation(typeof(VIServer), Critical = true)]
      public VIServer[] Server
      {
         get { return _server; }
         set { _server = value; }
      }

      private VIServer[] _server;
      #endregion

      #region BaseCmdlet

      /// <summary>
      /// The connections to work on come from Server.
      /// </summary>
      public override List<VIConnection> ConnectionListFromParameter
      {
         get { return GetConnectionListFromParameter(Server); }
      }

      protected override Type[] AffectedObjectTypes
      {
         get { return null; }
      }

      /// <summary>
      /// Throws on every call. The lookup itself runs in GetContentLibraryItemWorker.DoWork,
      /// reached through CreateWorker.
      /// </summary>
      protected override List<TaskInterop> DoWork(VIAutomation client,
         List<VIObjectCoreInterop> refs)
      {
         throw new NotImplementedException("The cmdlet logic is implemented in GetContentLibraryItemWorker class");
      }

      protected override void EndProcessingErrorHandled()
      {
         _outputHelper.ReportErrorIfNotFound(Name);
         // Id values go with the Id property of VIObject taken through reflection, while Name
         // values are passed alone.
         _outputHelper.ReportErrorIfNotFound(Id,
            typeof(VIObject).GetProperty("Id"));

         base.EndProcessingErrorHandled();
      }

      #endregion

      #region ParallelConnectionExecutor

      public CmdletWorker CreateWorker(ThreadSafeList outputSink, string connectionId, List<EvteTo.VimAutomation.Sdk.Interop.V1.VIObjectCoreInterop> moList)
      {
         // The list is downcast from the SDK interop type to the ViCore one the worker expects. Id
         // is null in the Default set and Name and ItemType are null in ById, and the worker
         // branches on that.
         return new GetContentLibraryItemWorker(outputSink, connectionId, moList.DowncastList<EvteTo.VimAutomation.Sdk.Interop.V1.VIObjectCoreInterop, VIObjectCoreInterop>(),
            this.Id, Name, this.ItemType);
      }

      public void WriteOutput(object obj)
      {
         WriteObject(obj);
      }

      #endregion
   }
}
