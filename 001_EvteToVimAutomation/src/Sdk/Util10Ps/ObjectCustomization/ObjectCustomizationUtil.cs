using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Management.Automation;

namespace EvteTo.VimAutomation.Sdk.Util10Ps.ObjectCustomization
{
   /// <summary>
   /// A value that a method takes or gives: the name of its type, its name, and whether it may be
   /// left out.
   /// </summary>
   public interface ElementInfo
   {
      string Type { get; }

      string Name { get; }

      bool Optional { get; }
   }

   /// <summary>
   /// A method that objects are extended with: what it takes and gives, and what it does on the
   /// object it is called on.
   /// </summary>
   public interface MethodInfo
   {
      string Name { get; }

      ElementInfo Output { get; }

      /// <summary>
      /// Null for a method that takes nothing.
      /// </summary>
      ElementInfo[] Input { get; }

      object Invoke(object target, object[] arguments);
   }

   public class SimpleElementInfo : ElementInfo
   {
      public SimpleElementInfo(string type, string name, bool optional = false)
      {
         Type = type;
         Name = name;
         Optional = optional;
      }

      public string Type { get; }

      public string Name { get; }

      public bool Optional { get; }
   }

   /// <summary>
   /// A method whose work is the given function of the target and the arguments.
   /// </summary>
   public class SimpleMethodInfo : MethodInfo
   {
      private readonly Func<object, object[], object> _invoke;

      public SimpleMethodInfo(string name, ElementInfo output, ElementInfo[] input, Func<object, object[], object> invoke)
      {
         Name = name;
         Output = output;
         Input = input;
         _invoke = invoke;
      }

      public string Name { get; }

      public ElementInfo Output { get; }

      public ElementInfo[] Input { get; }

      public object Invoke(object target, object[] arguments)
      {
         return _invoke(target, arguments);
      }
   }

   /// <summary>
   /// A method of one object as PowerShell calls it: the method info's work on the target. Its overload
   /// shows what the method takes and gives ("string Help(string methodName)").
   /// </summary>
   public class ExtensionMethod : PSMethodInfo
   {
      private readonly object _target;
      private readonly MethodInfo _method;

      public ExtensionMethod(object target, MethodInfo method)
      {
         _target = target;
         _method = method;
         SetMemberName(method.Name);
         var input = (method.Input ?? new ElementInfo[0]).Select(element => element.Type + " " + element.Name);
         OverloadDefinitions = new Collection<string> { string.Format("{0} {1}({2})", method.Output?.Type, method.Name, string.Join(", ", input)).Trim() };
      }

      public override Collection<string> OverloadDefinitions { get; }

      public override PSMemberTypes MemberType
      {
         get { return PSMemberTypes.CodeMethod; }
      }

      public override string TypeNameOfValue
      {
         get { return typeof(object).FullName; }
      }

      public override object Invoke(params object[] arguments)
      {
         return _method.Invoke(_target, arguments ?? new object[0]);
      }

      public override PSMemberInfo Copy()
      {
         return (PSMemberInfo)MemberwiseClone();
      }

      public override string ToString()
      {
         return string.Join(", ", OverloadDefinitions);
      }
   }

   public static class ObjectCustomizationUtil
   {
      /// <summary>
      /// The object (in a PSObject, unless it is one) with a note property for each entry.
      /// </summary>
      public static PSObject ExtendObject(object obj, IDictionary<string, object> properties)
      {
         var result = PSObject.AsPSObject(obj);
         foreach (var property in properties)
         {
            result.Properties.Add(new PSNoteProperty(property.Key, property.Value));
         }
         return result;
      }
   }
}
