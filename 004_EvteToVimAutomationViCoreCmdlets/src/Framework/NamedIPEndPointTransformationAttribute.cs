/*
 * Turns strings given to an endpoint parameter into NamedIPEndPoint values, one by one for a
 * collection, and leaves any other value unchanged.
 */
using System.Linq;
using System.Management.Automation;
using EvteTo.VimAutomation.ViCore.Types.V1;

namespace EvteTo.VimAutomation.ViCore.Cmdlets.Commands.Framework
{
   /// <summary>
   /// Text ("host" or "host:port", see NamedIPEndPoint.Parse) becomes endpoints; other values pass
   /// as they are.
   /// </summary>
   public class NamedIPEndPointTransformationAttribute : ArgumentTransformationAttribute
   {
      public override object Transform(EngineIntrinsics engineIntrinsics, object inputData)
      {
         // This is null for a single value, a string included, which then becomes one result; a
         // collection such as @("a", "b:80") gives an object array of two.
         var items = LanguagePrimitives.GetEnumerable(inputData)?.Cast<object>().ToArray();
         return items == null ? Endpoint(inputData) : items.Select(Endpoint).ToArray();
      }

      private static object Endpoint(object value)
      {
         value = value is PSObject psObject ? psObject.BaseObject : value;
         return value is string text ? NamedIPEndPoint.Parse(text) : value;
      }
   }
}
