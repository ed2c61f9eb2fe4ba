namespace EvteTo.VimAutomation.ViCore.Util10
{
   public static partial class SharedParameterHelper
   {
      /// <summary>
      /// One value given in two units (such as MB and GB) must be given in one only.
      /// </summary>
      public static void TryValidateUnits(bool firstSpecified, string firstName, bool secondSpecified, string secondName)
      {
         if (firstSpecified && secondSpecified)
         {
            throw ExceptionHelper.NewInvalidArgument("Core_SharedParameterHelper_TryValidateUnits_BothSpecified", secondName, firstName, secondName);
         }
      }
   }
}
