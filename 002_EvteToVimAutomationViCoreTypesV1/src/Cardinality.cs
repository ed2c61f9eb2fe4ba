namespace EvteTo.VimAutomation.ViCore.Types.V1
{
   /// <summary>
   /// How many tags of one category an object may carry: one (Single) or any number (Multiple).
   /// Undefined is a category's cardinality that the server did not give; no category is set to it.
   /// </summary>
   public enum Cardinality
   {
      Single,
      Multiple,
      Undefined,
   }
}
