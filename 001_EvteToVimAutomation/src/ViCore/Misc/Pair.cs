namespace EvteTo.VimAutomation.ViCore.Misc
{
   /// <summary>
   /// Two values that go together.
   /// </summary>
   public class Pair<TLeft, TRight>
   {
      public Pair(TLeft left, TRight right)
      {
         Left = left;
         Right = right;
      }

      public TLeft Left { get; }

      public TRight Right { get; }
   }
}
