using System;
using System.Collections.Generic;
using System.Linq;
using System.Management.Automation;
using EvteTo.VimAutomation.ViCore.Interop.V1.EsxCli;
using EvteTo.VimAutomation.Sdk.Interop.V1;
using EvteTo.Vim;
using EvteTo.VimAutomation.ViCore.Types.V1.EsxCli;
using EvteTo.VimAutomation.Sdk.Util10;
using EvteTo.VimAutomation.Sdk.Util10Ps.ObjectCustomization;
using EvteTo.VimAutomation.ViCore.Util10Ps;
using EvteTo.VimAutomation.Sdk.Types.V1;
using EvteTo.VimAutomation.ViCore.Interop.V1.EsxCli.Service;

namespace EvteTo.VimAutomation.ViCore.Cmdlets.Commands.EsxCli
{
   /// <summary>
   /// Abstract factory class for extending object returned by ExecuteEsxCli cmdlet.
   /// Concrete implementations are selected via factory method.
   /// This factory method determines which version of objects will be returned by ExecuteEsxCli cmdlet.
   /// </summary>
   abstract internal class EsxCliWrappingFactory
   {
      /// <summary>
      /// Determines concrete implementation of EsxCliWrappingFactory
      /// based on parameter. This parameter comes from ExecuteEsxCli cmdlet 
      /// parameter set. If ExecuteEsxCli.ParameterSet_OBJECT is set then V2 
      /// is created.
      /// </summary>
      public static EsxCliWrappingFactory Create(EsxCliFormatVersion formatVersion)
      {
         // Any format version other than V2 falls back to the V1 wrapping.
         if (formatVersion == EsxCliFormatVersion.V2)
         {
            return new EsxCliWrappingFactoryV2();
         }

         return new EsxCliWrappingFactoryV1();
      }

      /// <summary>
      /// Extend an object of type EsxCli or EsxCliElement with ScriptMethod members 
      /// which wrap API calls for invoking ESXCli methods.
      /// Each call invokes the corresponding ESXCli method on the host.
      /// </summary>
      /// <param name="parent">Object of type <see cref="EvteTo.VimAutomation.ViCore.Types.V1.EsxCli.EsxCli"/> 
      /// for EsxCli root object or of type EsxCliElement for namespaces and instance objects.</param>
      /// <param name="childElements">Array of child elements for the above namespace or instance object.</param>
      public virtual PSObject ExtendObject(object parent, List<EsxCliElement> childElements)
      {
         string message;
         // Only the root EsxCli object or an EsxCliElement is accepted; any other type is rejected
         // before any wrapping starts. A null parent throws NullReferenceException here rather
         // than ArgumentException.
         if (!(parent is EvteTo.VimAutomation.ViCore.Types.V1.EsxCli.EsxCli) && 
             !(parent is EsxCliElement))
         {
            message = string.Format("The type {0} of the specified argument is not valid. Expected types are: '{1}' and '{2}'", 
                                    parent.GetType().FullName,
                                    typeof(EvteTo.VimAutomation.ViCore.Types.V1.EsxCli.EsxCli).FullName,
                                    typeof(EsxCliElement).FullName);
            throw new ArgumentException(message, "parent");
         }

         PSObject result = null;
         // Child elements are wrapped recursively, each keyed by its Name, so the result exposes a
         // property tree mirroring the namespaces. ToDictionary throws if two children share a
         // name.
         if (childElements.HasValue())
         {
            result = ObjectCustomizationUtil.ExtendObject(
              parent,
              childElements.Select(MoHelper.ConvertToVersion<EsxCliElementInterop>)
                           .ToDictionary(element => element.Name,
                                          element => (object)ExtendObject(element, element.ChildElements)));
         }

         // A parent with no children is still wrapped, so callers always get a PSObject back.
         result = result ?? new PSObject(parent);
         if (parent is EsxCliElement)
         {
            var element = MoHelper.ConvertToVersion<EsxCliElementInterop>(parent as EsxCliElement);
            // Every element gets a parameterless Help method, whether it is a namespace or an
            // instance.
            result.Methods.Add(CreateProxyHelpMethod(element));

            // Only managed-object instances carry callable methods, and the derived factory
            // decides how they are attached.
            if (element.IsManagedObjectInstance)
            {
               ExtendObject(result, element.Methods);
            }
         }

         return result;
      }

      /// <summary>
      /// Create extension method to retrieve documentation about this cmdlet.
      /// </summary>
      /// <param name="element">EsxCli element for which to retrieve help.</param>
      protected ExtensionMethod CreateProxyHelpMethod(EsxCliElement element)
      {
         MethodInfo helpMethodDef =
            new SimpleMethodInfo(
               "Help",
               new SimpleElementInfo("string", "result"),
               null,
               (param0, param1) => GetHelp(element, null));

         return new ExtensionMethod(element, helpMethodDef);
      }

      protected object GetHelp(EsxCliElement element, string methodName)
      {
         // A null or empty method name asks for help on the element itself rather than on one
         // method.
         object result = string.IsNullOrEmpty(methodName)
            ? element.help()
            : element.help(methodName);

         return result;
      }

      protected abstract void ExtendObject(PSObject esxCliElement,
                                           List<MethodInfo> esxCliMethods);
   }

   /// <summary>
   /// Concrete implementation which is used to wrap return objects
   /// from ExecuteEsxCli cmdlet. In this particular case ExecuteEsxCli
   /// is called with Script or V1 parameter.
   /// </summary>
   internal class EsxCliWrappingFactoryV1 : EsxCliWrappingFactory
   {
      protected override void ExtendObject(PSObject esxCliElement,
                                           List<MethodInfo> esxCliMethods)
      {
         // A null method list adds nothing, not even the per-instance Help overload.
         if (esxCliMethods != null)
         {
            var element = (EsxCliElement)esxCliElement.BaseObject;
            foreach (MethodInfo methodInfo in esxCliMethods)
            {
               esxCliElement.Methods.Add(
                  new EsxCliExtensionMethod(MoHelper.ConvertToVersion<EsxCliElementInterop>(element),
                                                 methodInfo)
                  );
            }

            // This Help is added after the element already received a parameterless Help in
            // ExtendObject, so both are present on the same object.
            esxCliElement.Methods.Add(CreateHelpExtensionMethodForInstanceElement(element));
         }
      }

      private ExtensionMethod CreateHelpExtensionMethodForInstanceElement(EsxCliElement element)
      {
         MethodInfo methodDefinition =
            new SimpleMethodInfo(
               "Help",
               new SimpleElementInfo("string", "result"),
               new[] { new SimpleElementInfo("string", "methodName") },
               (targetElement, invokeArgs) => GetHelp((EsxCliElement)targetElement, 
                                                      (invokeArgs.HasValue() ? invokeArgs[0].ToString() : null)));

         ExtensionMethod esxCliHelpProxyMethod = new ExtensionMethod(element, methodDefinition);
         // The parameterless signature is listed first so overload display shows that Help can be
         // called without arguments.
         esxCliHelpProxyMethod.OverloadDefinitions.Insert(0, "string Help()");
         return esxCliHelpProxyMethod;
      }
   }
}
