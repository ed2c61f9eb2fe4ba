using System;
using System.Linq;
using System.Management.Automation;
using EvteTo.VimAutomation.ViCore.Impl.V1;

namespace EvteTo.VimAutomation.ViCore.Util10Ps.BaseCmdlet
{
   /// <summary>
   /// A managed object reference parameter also takes its text "Type-value", as the module's objects
   /// give it in their Id (text with no dash is a value of no type).
   /// </summary>
   [AttributeUsage(AttributeTargets.Property | AttributeTargets.Field)]
   public class MoRefTransformationAttribute : ArgumentTransformationAttribute
   {
      public override object Transform(EngineIntrinsics engineIntrinsics, object inputData)
      {
         var items = LanguagePrimitives.GetEnumerable(inputData);
         return items == null ? ToMoRef(inputData) : items.Cast<object>().Select(ToMoRef).ToArray();
      }

      private static object ToMoRef(object item)
      {
         object value = item is PSObject psObject ? psObject.BaseObject : item;
         return value is string text ? ViewConverter.ToMoRef(text) ?? new Vim.ManagedObjectReference { Value = text } : value;
      }
   }
}
