using System;
using System.Collections.Generic;
using System.Management.Automation;
using EvteTo.VimAutomation.ViCore.Cmdlets.Commands.Framework.DefaultValue;
using EvteTo.VimAutomation.ViCore.Interop.V1;
using EvteTo.VimAutomation.ViCore.Interop.V1.Task;
using EvteTo.VimAutomation.ViCore.Types.V1.Inventory;
using EvteTo.VimAutomation.ViCore.Types.V1.VM;
using EvteTo.VimAutomation.ViCore.Types.V1;
using EvteTo.VimAutomation.ViCore.Util10Ps.Provider;
using EvteTo.VimAutomation.ViCore.Util10Ps;
using EvteTo.VimAutomation.ViCore.Util10Ps.Utils.VersionAgnostic;
using EvteTo.VimAutomation.Sdk.Util10;
using EvteTo.VimAutomation.Sdk.Util10Ps.BaseCmdlet;

namespace EvteTo.VimAutomation.ViCore.Cmdlets.Commands
{
   /// <summary>
   /// Lists questions that virtual machines are waiting on, for each connected server in parallel.
   /// </summary>
   [Cmdlet(VerbsCommon.Get, "VMQuestion", ConfirmImpact = ConfirmImpact.None)]
   [OutputType(typeof(VMQuestion))]
   public  class GetVMQuestion :
      ViCore.Util10Ps.BaseCmdlet.BaseCmdlet, 
      ParallelConnectionExecutor
   {
      #region backing fields

      // The default parameter value is meant to mask the fact
      // that there is a pipeline parameter that is mandatory
      VirtualMachine[] _vm = DefaultVmValue.ArrayInstance;

      private string _questionId;
      private string _questionText;
      private VIServer[] _server;

      /// <summary>
      /// <para type="description">Selects the virtual machines for which a question
      /// will be retrieved. If no virtual machines are selected via <see cref="VM"/>,
      /// by default the cmdlet deals with the virtual machine that is in context.
      /// </para>
      /// </summary>
      [ProviderContext(SearchUp = false, AcceptableType = typeof(VirtualMachine))]
      [Parameter(Mandatory = false, ValueFromPipeline = true)]
      [ObnArgumentTransformation(typeof(VirtualMachine), Critical = false)]
      public VirtualMachine[] VM
      {
         get
         {
            return _vm;
         }
         set
         {
            _vm = value;
         }
      }

      /// <summary>
      /// <para type="description">Filters the cmdlet output by a substring
      /// (case-sensitive). i.e. if the question text matches the filter
      /// string, the question is returned via this cmdlet. </para>
      /// </summary>
      [Parameter(Position = 0)]
      [ValidateNotNull]
      [Alias("Text")]
      public string QuestionText
      {
         get
         {
            return _questionText;
         }
         set
         {
            _questionText = value;
         }
      }

      /// <summary>
      /// <para type="description">Filters the cmdlet output by a substring
      /// (case-sensitive). i.e. if the question id matches the filter
      /// string, the question is returned via this cmdlet. </para>
      /// </summary>
      [ValidateNotNull]
      [Parameter]
      public string QuestionId
      {
         get
         {
            return _questionId;
         }
         set
         {
            _questionId = value;
         }
      }

      [Parameter]
      [ObnArgumentTransformation(typeof(VIServer), Critical = true)]
      public VIServer[] Server
      {
         get
         {
            return _server;
         }
         set
         {
            _server = value;
         }
      }

      #endregion

      #region cmdlet life cycle methods

      /// <summary>
      /// <para type="description">Gets the list of affectedtypes</para>
      /// </summary>
      protected override Type[] AffectedObjectTypes
      {
         get { return null; }
      }

      /// <summary>
      /// <para type="description">Gets the list of pipeline parameter objects.</para>
      /// </summary>
      protected override void GetMoListFromCmdletParameter(out IList<EvteTo.VimAutomation.Sdk.Interop.V1.VIObjectCoreInterop> moList, out string parameterName, out bool isServerParameterObnOnly)
      {
         // With no VM given, the default placeholder array is what gets converted here.
         moList = _vm.ConvertToVersion<EvteTo.VimAutomation.Sdk.Interop.V1.VIObjectCoreInterop>();
         parameterName = "VM";
         // True here, whereas GetVMHost sets it to false.
         isServerParameterObnOnly = true;
      }

      /// <summary>
      /// <para type="description">Abstract method that gets called in the case of sequential invocation</para>
      /// </summary>
      /// <param name="client">used by the framework</param>
      /// <param name="moList">used by the framework</param>
      protected override List<TaskInterop> DoWork(VIAutomation client, List<VIObjectCoreInterop> moList)
      {
         // All work is done in GetVMQuestionWorker through CreateWorker, so this sequential path
         // is never meant to run.
         throw new NotImplementedException("The cmdlet logic is implemented in GetVMQuestionWorker class");
      }
      #endregion

      #region ParallelConnectionExecutor members
      public CmdletWorker CreateWorker(ThreadSafeList outputSink, string connectionId, List<EvteTo.VimAutomation.Sdk.Interop.V1.VIObjectCoreInterop> moList)
      {
         // Only the id and text filters are passed on; the virtual machines reach the worker
         // through moList.
         return new GetVMQuestionWorker(
            outputSink,
            connectionId,
            CommonUtil.DowncastList<EvteTo.VimAutomation.Sdk.Interop.V1.VIObjectCoreInterop, VIObjectCoreInterop>(moList),
            _questionId,
            _questionText);
      }

      /// <summary>
      /// Writes one object to the cmdlet's output.
      /// </summary>
      public void WriteOutput(object obj)
      {
         WriteObject(obj);
      }
      #endregion

   }
}
