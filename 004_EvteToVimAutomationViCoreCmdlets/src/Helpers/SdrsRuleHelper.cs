/*
 * Separates advanced options into VM anti-affinity rules and all other options, then builds an
 * option list in which every anti-affinity rule includes a given VM. The constructor splits the
 * input once, and the suggestion method works on copies, so repeated calls start from the same
 * stored rules.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using EvteTo.VimAutomation.ViCore.Types.V1;
using EvteTo.VimAutomation.ViCore.Types.V1.DatastoreManagement;
using EvteTo.VimAutomation.ViCore.Types.V1.Inventory;

namespace EvteTo.VimAutomation.ViCore.Cmdlets.Commands.Helpers
{
   internal class SdrsRuleHelper
   {
      private readonly ReadOnlyCollection<AdvancedOption> _advancedOptionListNoVmAa;
      private readonly ReadOnlyCollection<SdrsVMAntiAffinityRule> _vmAaRuleList;

      public SdrsRuleHelper(IEnumerable<AdvancedOption> advancedOptionList)
      {
         var optionsNoVmAaList = new List<AdvancedOption>();
         var vmAaRuleList = new List<SdrsVMAntiAffinityRule>();
         // A null input, and null entries in it, leave both lists empty or skipped rather than
         // failing.
         if (advancedOptionList != null)
         {
            foreach (var option in advancedOptionList)
            {
               if (option != null)
               {
                  var vmAaRule = option as SdrsVMAntiAffinityRule;
                  if (vmAaRule != null)
                  {
                     vmAaRuleList.Add(vmAaRule);
                  }
                  else
                  {
                     optionsNoVmAaList.Add(option);
                  }
               }
            }
         }

         _advancedOptionListNoVmAa = optionsNoVmAaList.AsReadOnly();
         _vmAaRuleList = vmAaRuleList.AsReadOnly();
      }

      public List<AdvancedOption> SuggestOptionsForVmRelocation(VirtualMachine vm)
      {
         // Rules are copied so replacing one below never alters the stored list.
         var vmAaRuleArray = new List<SdrsVMAntiAffinityRule>(_vmAaRuleList);
         for (var i = 0; i < vmAaRuleArray.Count; i++)
         {
            var rule = vmAaRuleArray[i];
            // Membership is checked by Uid; for example, a rule with VMs A and B gets a new rule
            // A, B, C for VM C, while a rule already holding C is kept.
            if (Array.TrueForAll(rule.VM, vmInAa => vmInAa.Uid != vm.Uid))
            {
               // vm not yet associated with the rule -> associate it
               var vmListNew = new List<VirtualMachine>(rule.VM);
               vmListNew.Add(vm);
               vmAaRuleArray[i] = new SdrsVMAntiAffinityRule(vmListNew.ToArray());
            }
         }

         var adjustedOptionList = new List<AdvancedOption>(_advancedOptionListNoVmAa);
         // Non-rule options come first in their original order, followed by the rules.
         adjustedOptionList.AddRange(vmAaRuleArray.ToArray());
         return adjustedOptionList;
      }
   }
}
