using System;

namespace EvteTo.VimAutomation.Sdk.Util10Ps.BaseCmdlet
{
   /// <summary>
   /// A parameter the base settles before the work: a placeholder of Framework.DefaultValue ("not
   /// given") becomes the object of the context or nothing, and a Mandatory one that is then empty
   /// ends the command. A Critical one that was given and holds nothing (names that matched nothing)
   /// leaves nothing to do.
   /// </summary>
   [AttributeUsage(AttributeTargets.Property)]
   public class ViParameterAttribute : Attribute
   {
      public bool Mandatory { get; set; }

      public bool Critical { get; set; }

      /// <summary>
      /// The parameter set the attribute holds for; null for the sets of the parameter.
      /// </summary>
      public string ParameterSetName { get; set; }
   }
}
