/*
 * Turns each esxcli method of a wrapped element into a child PowerShell object with
 * script-callable Invoke and Help members, plus CreateArgs when the method takes input.
 * ExtendObject builds one child per method and attaches the children to the element under the
 * method names. The extension methods are bound to the parent EsxCliElement rather than to the
 * child, so at call time Invoke receives that element together with the captured MethodInfo.
 * CreateArgs returns a Hashtable of placeholder descriptions for the user to fill in, and Invoke
 * drops any entry still holding a placeholder before passing the rest as named arguments.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using EvteTo.VimAutomation.ViCore.Types.V1.EsxCli;
using EvteTo.VimAutomation.Sdk.Util10Ps.ObjectCustomization;
using System.Management.Automation;
using EvteTo.VimAutomation.Sdk.Util10;
using EvteTo.VimAutomation.Sdk.Interop.V1;
using EvteTo.VimAutomation.ViCore.Interop.V1.EsxCli;
using EvteTo.VimAutomation.ViCore.Interop.V1;
using EvteTo.VimAutomation.ViCore.Util10Ps;
using EvteTo.VimAutomation.ViCore.Cmdlets.Resources;

namespace EvteTo.VimAutomation.ViCore.Cmdlets.Commands.EsxCli
{
   internal class EsxCliWrappingFactoryV2 : EsxCliWrappingFactory
   {
      #region Protected methods

      /// <summary>
      /// Extends a wrapped esxcli element with one child element per
      /// esxcli method. Each child element provides Invoke, Help and,
      /// for methods that take input, CreateArgs.
      /// </summary>
      /// <param name="esxCliElement">The wrapped esxcli element.</param>
      /// <param name="esxCliMethods">The esxcli methods of the element.</param>
      protected override void ExtendObject(
         PSObject esxCliElement, List<MethodInfo> esxCliMethods)
      {
         // A null method list leaves the element without children. An empty list still reaches
         // ExtendObject, with an empty dictionary.
         if (esxCliMethods != null)
         {
            var element = (EsxCliElement)esxCliElement.BaseObject;

            // Keys are the esxcli method names. ToDictionary throws ArgumentException if two
            // methods share a name.
            var childMethods = esxCliMethods.ToDictionary(
               esxCliMethod => esxCliMethod.Name,
               esxCliMethod => (object)CreateChildMethodElement(element, esxCliMethod));

            ObjectCustomizationUtil.ExtendObject(esxCliElement, childMethods);
         }
      }

      #region Child methods creation

      private PSObject CreateChildMethodElement(
         EsxCliElement esxCliElement,
         MethodInfo esxCliMethod)
      {
         // The child wraps only the method name. Its behaviour comes entirely from the extension
         // methods added below, each of which is bound to the parent element.
         var result = new PSObject(new EsxCliMethodElement(esxCliMethod.Name));
         result.Methods.Add(CreateInvokeExtensionMethod(
            esxCliElement,
            esxCliMethod));

         // CreateArgs is offered only for methods with input, because its Hashtable lists the
         // input parameters.
         if (esxCliMethod.Input.HasValue())
         {
            result.Methods.Add(CreateGetSpecExtensionMethod(
               esxCliElement,
               esxCliMethod));
         }

         result.Methods.Add(CreateHelpExtensionMethodForMethodElement(
            esxCliElement,
            esxCliMethod.Name));
         return result;
      }

      private ExtensionMethod CreateInvokeExtensionMethod(
         EsxCliElement esxCliElement,
         MethodInfo esxCliMethodInfo)
      {
         // Invoke takes a single Hashtable parameter named args when the method has input and no
         // parameters otherwise. This matches the argument check in InvokeWithNamedArguments.
         var parameters = esxCliMethodInfo.Input.HasValue()
                         ? new ElementInfo[] { new SimpleElementInfo("Hashtable", "args", false) }
                         : null;

         var invokeMethodInfo = new SimpleMethodInfo(
            "Invoke",
            esxCliMethodInfo.Output,
            parameters,
            (targetObject, arguments) => InvokeWithNamedArguments(
               (EsxCliElement)targetObject,
               esxCliMethodInfo,
               arguments));

         return new ExtensionMethod(esxCliElement, invokeMethodInfo);
      }

      private object InvokeWithNamedArguments(
         EsxCliElement esxCliElement,
         MethodInfo esxCliMethodInfo,
         object[] arguments)
      {
         // The MethodInfo is captured when the child is built but checked only here, so a child
         // built from another MethodInfo type fails on its first Invoke rather than at creation.
         if (!(esxCliMethodInfo is NamedArgumentMethodInfo))
         {
            var msgFormat = "The type '{0}' of the specified esxCliMethodInfo argument "
                            + " is not valid. The expected type is: '{1}'.";
            var msg = string.Format(
               msgFormat,
               esxCliMethodInfo.GetType().FullName,
               typeof(NamedArgumentMethodInfo).FullName);
            throw new ArgumentException(msg, "esxCliMethodInfo");
         }

         if (arguments.HasValue())
         {
            // Once arguments has a value, it must be exactly one Hashtable. A second value or a
            // non-Hashtable first value is rejected.
            if (arguments.Length > 1 || !(arguments[0] is Hashtable))
            {
               throw new ArgumentException(
                  "If specified, the arguments parameter must " +
                  "contain a single value of type Hashtable.");
            }
         }

         EsxCliNamedArgumentCollection namedArguments = null;
         if (arguments.HasValue())
         {
            // Casting the Hashtable to a dictionary<Object, Object> and then to
            // Dictionary<string, object> throws an exception. For some reason
            // the ToDictionary function cannot convert back to string from object.
            namedArguments = new EsxCliNamedArgumentCollection(
               ((Hashtable)arguments[0])
                  .Cast<DictionaryEntry>()
                  .Where(item => !(item.Value is EsxCliUnsetArgumentDescription))
                  .ToDictionary(item => (string)item.Key, item => item.Value));
         }

         // The element is converted to its interop form before the named-argument method is built
         // around it.
         var method = new EsxCliExtensionMethod(
            MoHelper.ConvertToVersion<EsxCliElementInterop>(esxCliElement),
            esxCliMethodInfo);

         // With no arguments, Invoke is called without a collection.
         return namedArguments == null
                   ? method.Invoke()
                   : method.Invoke(namedArguments);
      }

      private ExtensionMethod CreateGetSpecExtensionMethod(
         EsxCliElement esxCliElement,
         MethodInfo esxCliMethod)
      {
         var getSpecMethodInfo = new SimpleMethodInfo(
            "CreateArgs",
            new SimpleElementInfo("Hashtable", "result", false),
            null,
            (param0, param1) => GetArgumentSpec(esxCliMethod));

         return new ExtensionMethod(esxCliElement, getSpecMethodInfo);
      }

      private Hashtable GetArgumentSpec(MethodInfo esxCliMethod)
      {
         var result = new Hashtable();
         // With no input, the result is an empty Hashtable.
         if (esxCliMethod.Input != null)
         {
            foreach (var element in esxCliMethod.Input)
            {
               var esxCliElement = new EsxCliUnsetArgumentDescription(
                  element.Type,
                  element.Optional);
               // Hashtable.Add throws if two input elements share a name. Each value's ToString
               // shows the type in brackets, followed by ", optional" for optional arguments.
               result.Add(element.Name, esxCliElement);
            }
         }

         return result;
      }

      protected ExtensionMethod CreateHelpExtensionMethodForMethodElement(
         EsxCliElement element,
         string methodName)
      {
         // Help returns the string that the inherited GetHelp gives for this element and method
         // name.
         var helpMethodInfo = new SimpleMethodInfo(
            "Help",
            new SimpleElementInfo("string", "result", false),
            null,
            (param0, param1) => GetHelp(element, methodName));

         return new ExtensionMethod(element, helpMethodInfo);
      }

      #endregion

      #endregion
   }
}
