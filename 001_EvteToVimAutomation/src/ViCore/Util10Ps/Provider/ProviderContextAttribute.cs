using System;

namespace EvteTo.VimAutomation.ViCore.Util10Ps.Provider
{
   /// <summary>
   /// A parameter whose value, when left out, is the object of the provider location the session
   /// stands in (SearchUp: or the nearest one above it), when that is in a drive of the inventory (an
   /// InventoryDriveInfo, such as a datastore drive); elsewhere it stays "not given" (see ViParameterAttribute).
   /// </summary>
   [AttributeUsage(AttributeTargets.Property)]
   public class ProviderContextAttribute : Attribute
   {
      public bool SearchUp { get; set; }

      /// <summary>
      /// The type the context object must be of to stand for the parameter.
      /// </summary>
      public Type AcceptableType { get; set; }
   }
}
