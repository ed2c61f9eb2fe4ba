using System;
using System.Linq;
using System.Management.Automation;
using EvteTo.VimAutomation.ViCore.Cmdlets.Resources;

namespace EvteTo.VimAutomation.ViCore.Common
{
   /// <summary>
   /// The kinds of views by the names of their classes in the client library.
   /// </summary>
   public static class ViewTypes
   {
      /// <summary>
      /// The view class of the name (in any case), or null.
      /// </summary>
      public static Type Find(string name)
      {
         return typeof(Vim.ViewBase).Assembly.GetTypes()
            .FirstOrDefault(type => typeof(Vim.ViewBase).IsAssignableFrom(type) && type.Name.Equals(name, StringComparison.OrdinalIgnoreCase));
      }
   }

   /// <summary>
   /// A view type parameter also takes the name of the view class.
   /// </summary>
   [AttributeUsage(AttributeTargets.Property | AttributeTargets.Field)]
   public class ViewTypeTransformationAttribute : ArgumentTransformationAttribute
   {
      public override object Transform(EngineIntrinsics engineIntrinsics, object inputData)
      {
         object value = inputData is PSObject psObject ? psObject.BaseObject : inputData;
         return value is string name
            ? ViewTypes.Find(name) ?? throw new ArgumentTransformationMetadataException(string.Format(Strings.Core_ViewTypeTransformation_NotFound, name))
            : value;
      }
   }

   /// <summary>
   /// Only the views of managed entities can be searched for.
   /// </summary>
   [AttributeUsage(AttributeTargets.Property | AttributeTargets.Field)]
   public class ValidateViewTypeAttribute : ValidateArgumentsAttribute
   {
      protected override void Validate(object arguments, EngineIntrinsics engineIntrinsics)
      {
         if (!(arguments is Type type && typeof(Vim.ManagedEntity).IsAssignableFrom(type)))
         {
            throw new ValidationMetadataException(string.Format(Strings.Core_ValidateViewType_NotEntityView, arguments));
         }
      }
   }
}
