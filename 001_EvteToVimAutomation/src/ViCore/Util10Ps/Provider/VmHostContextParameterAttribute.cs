using System;

namespace EvteTo.VimAutomation.ViCore.Util10Ps.Provider
{
   /// <summary>
   /// A host parameter whose value, when left out (DefaultVmHostValue), is the host of the context:
   /// the one host of each of the command's connections that holds a single host.
   /// </summary>
   [AttributeUsage(AttributeTargets.Property)]
   public class VmHostContextParameterAttribute : Attribute
   {
   }
}
