using System.Collections.Generic;
using System.Linq;
using EvteTo.VimAutomation.Sdk.Util10Ps.ObjectCustomization;
using EvteTo.VimAutomation.ViCore.Types.V1.EsxCli;

namespace EvteTo.VimAutomation.ViCore.Interop.V1.EsxCli
{
   public interface EsxCliInterop : Types.V1.EsxCli.EsxCli
   {
      /// <summary>
      /// The top namespaces.
      /// </summary>
      List<EsxCliElement> ChildElements { get; }
   }

   public interface EsxCliElementInterop : EsxCliElement
   {
      List<EsxCliElement> ChildElements { get; }

      /// <summary>
      /// True for a namespace that has methods.
      /// </summary>
      bool IsManagedObjectInstance { get; }

      /// <summary>
      /// Its methods, as NamedArgumentMethodInfo.
      /// </summary>
      List<MethodInfo> Methods { get; }

      /// <summary>
      /// Runs the method of the namespace on the host with the arguments given by name; a structure
      /// comes back as an object with a property per field, a list as an array.
      /// </summary>
      object Invoke(string methodName, EsxCliNamedArgumentCollection arguments);
   }

   /// <summary>
   /// The arguments of a command-line method by name.
   /// </summary>
   public class EsxCliNamedArgumentCollection : Dictionary<string, object>
   {
      public EsxCliNamedArgumentCollection(IDictionary<string, object> arguments) : base(arguments)
      {
      }
   }

   /// <summary>
   /// A method of a command-line namespace. It is called on its namespace with the arguments by name
   /// (one EsxCliNamedArgumentCollection) or with their values in the order of Input, where a null
   /// value leaves its argument out.
   /// </summary>
   public class NamedArgumentMethodInfo : SimpleMethodInfo
   {
      public NamedArgumentMethodInfo(string name, ElementInfo output, ElementInfo[] input)
         : base(name, output, input, (target, arguments) => ((EsxCliElementInterop)target).Invoke(name, Named(input, arguments)))
      {
      }

      private static EsxCliNamedArgumentCollection Named(ElementInfo[] input, object[] arguments)
      {
         return arguments.Length == 1 && arguments[0] is EsxCliNamedArgumentCollection collection
            ? collection
            : new EsxCliNamedArgumentCollection((input ?? new ElementInfo[0]).Zip(arguments, (element, value) => (element.Name, value))
               .Where(argument => argument.value != null).ToDictionary(argument => argument.Name, argument => argument.value));
      }
   }

   /// <summary>
   /// A method of a command-line namespace as PowerShell calls it on the namespace's object.
   /// </summary>
   public class EsxCliExtensionMethod : ExtensionMethod
   {
      public EsxCliExtensionMethod(EsxCliElementInterop element, MethodInfo method) : base(element, method)
      {
      }
   }
}
