namespace EvteTo.VimAutomation.ViCore.Types.V1.EsxCli
{
   /// <summary>
   /// A namespace of a host's command line, such as system.hostname.
   /// </summary>
   public interface EsxCliElement
   {
      string Name { get; }

      /// <summary>
      /// The help text of the namespace: what it is for, its methods and its namespaces.
      /// </summary>
      object help();

      /// <summary>
      /// The help text of one method of the namespace: what it does, its arguments and its result.
      /// </summary>
      object help(string methodName);
   }
}
