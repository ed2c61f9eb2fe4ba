using System.Collections.Generic;
using System.Linq;
using EvteTo.VimAutomation.Sdk.Util10;
using EvteTo.VimAutomation.ViCore.Interop.V1;
using EvteTo.VimAutomation.ViCore.Interop.V1.Inventory;
using EvteTo.VimAutomation.ViCore.Interop.V1.Task;

namespace EvteTo.VimAutomation.ViCore.Cmdlets.Commands
{
   /// <summary>
   /// Get-VMQuestion on one connection: the questions its VMs (all of them when none was given) wait
   /// on, whose id and text hold the filters (case-sensitive substrings), go to the output sink.
   /// </summary>
   public class GetVMQuestionWorker : ViCore.Util10Ps.BaseCmdlet.CmdletWorker
   {
      private readonly string _questionId;
      private readonly string _questionText;

      public GetVMQuestionWorker(ThreadSafeList outputSink, string connectionId, List<VIObjectCoreInterop> moList, string questionId, string questionText)
         : base(outputSink, connectionId, moList)
      {
         _questionId = questionId;
         _questionText = questionText;
      }

      protected override List<TaskInterop> DoWork(List<VIObjectCoreInterop> moList)
      {
         foreach (var question in Client.VmService.GetVMQuestion(moList?.OfType<VirtualMachineInterop>()))
         {
            if ((_questionId == null || question.Id.Contains(_questionId)) && (_questionText == null || question.Text.Contains(_questionText)))
            {
               WriteOutput(question);
            }
         }
         return null;
      }
   }
}
