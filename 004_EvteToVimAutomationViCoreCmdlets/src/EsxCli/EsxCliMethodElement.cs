using EvteTo.VimAutomation.ViCore.Types.V1.EsxCli;
using System;
using EvteTo.VimAutomation.ViCore.Interop.V1.EsxCli;
using EvteTo.VimAutomation.Sdk.Util10;
using EvteTo.VimAutomation.ViCore.Cmdlets.Resources;

namespace EvteTo.VimAutomation.ViCore.Cmdlets.Commands.EsxCli
{
   internal class EsxCliMethodElement
   {
      public string Name { get; private set; }

      /// <summary>
      /// Initializes the instance of <see cref="EsxCliMethodElement"/>
      /// </summary>
      /// <param name="name">Name of the esxcli method</param>
      public EsxCliMethodElement(String name)
      {
         Name = name;
      }
   }

   /// <summary>
   /// Placeholder value for an argument the user has not set yet; its ToString is what the user
   /// sees in the Hashtable returned by CreateArgs.
   /// </summary>
   internal class EsxCliUnsetArgumentDescription
   {
      // The type name of the argument. It is for information to the user.
      private readonly string _typeName;
      // A boolean value specifying whether the argument is optional.
      private readonly bool _optional;

      public EsxCliUnsetArgumentDescription(string typeName, bool optional)
      {
         _typeName = typeName;
         _optional = optional;
      }

      public override string ToString()
      {
         // For example, type "string" with optional true gives "[string], optional", and with
         // optional false gives "[string]".
         var typeAndOptionalDescription = _optional
                                  ? string.Format("[{0}], {1}", _typeName, "optional")
                                  : string.Format("[{0}]", _typeName);

         return string.Format(Strings.ViCore_EsxCliUnsetArgumentDescription, typeAndOptionalDescription);
      }
   }
}
