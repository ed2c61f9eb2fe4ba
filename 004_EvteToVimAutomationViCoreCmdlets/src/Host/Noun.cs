namespace EvteTo.VimAutomation.ViCore.Cmdlets.Commands.Host
{
   /// <summary>
   /// Nouns of the host cmdlets that more than one cmdlet names.
   /// </summary>
   public static class Noun
   {
      public const string Datastore = "Datastore";

      public const string VirtualPortGroup = "VirtualPortGroup";

      public const string VirtualSwitch = "VirtualSwitch";
   }
}
