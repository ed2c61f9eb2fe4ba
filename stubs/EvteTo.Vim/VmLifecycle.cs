// Stands in for the platform's web-services client library and management server: what New-VM, Wait-Task and
// Get-VMQuestion reach on the server (the questions virtual machines wait on, ...).
using System.Linq;
using System.Xml.Linq;

namespace EvteTo.Vim
{
   public partial class VirtualMachineRuntimeInfo
   {
      // The question the VM waits on, or null.
      public VirtualMachineQuestionInfo Question { get; set; }
   }

   public partial class VirtualMachineQuestionInfo : DynamicData
   {
      public string Id { get; set; }
      public string Text { get; set; }
      public ChoiceOption Choice { get; set; }
   }

   public partial class ChoiceOption : DynamicData
   {
      public ElementDescription[] ChoiceInfo { get; set; }
      public int? DefaultIndex { get; set; }
   }

   public partial class StandInServer
   {
      // <question id="..." text="..." choices="label|label|..." default="index"/> inside a <vm>.
      private static VirtualMachineQuestionInfo Question(XElement q) =>
         q == null ? null : new VirtualMachineQuestionInfo
         {
            Id = Text(q, "id"),
            Text = Text(q, "text"),
            Choice = new ChoiceOption
            {
               ChoiceInfo = Text(q, "choices").Split('|').Select((label, i) => new ElementDescription { Key = i.ToString(), Label = label, Summary = label }).ToArray(),
               DefaultIndex = (int)Number(q, "default"),
            },
         };
   }
}
