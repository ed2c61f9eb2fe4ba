namespace EvteTo.VimAutomation.ViCore.Types.V1.EsxCli
{
   /// <summary>
   /// The command line of a host, as Get-EsxCli writes it: its top namespaces are properties of the
   /// object written.
   /// </summary>
   public interface EsxCli
   {
   }

   /// <summary>
   /// The two shapes of the objects Get-EsxCli writes: V1 has a method per command-line method on its
   /// namespace, V2 an object per method with Invoke, Help and (for methods with arguments) CreateArgs.
   /// </summary>
   public enum EsxCliFormatVersion
   {
      V1,
      V2,
   }
}
