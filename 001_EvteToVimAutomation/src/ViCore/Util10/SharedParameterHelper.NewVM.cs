using System.Linq;
using EvteTo.VimAutomation.Sdk.Types.V1.ErrorHandling.VimException;
using EvteTo.VimAutomation.ViCore.Interop.V1.Inventory;
using EvteTo.VimAutomation.ViCore.Types.V1.Host;

namespace EvteTo.VimAutomation.ViCore.Util10
{
   /// <summary>
   /// Checks of parameters that several commands share; each throws an invalid-argument error.
   /// </summary>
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

      /// <summary>
      /// The host must be in one of the states.
      /// </summary>
      public static void VerifyVmHostState(VMHostInterop host, params VMHostState[] states)
      {
         if (!states.Contains(host.State))
         {
            throw ExceptionHelper.NewInvalidArgument("Core_SharedParameterHelper_VerifyVmHostState_InvalidState", "VMHost",
               host.Name, host.State, string.Join(", ", states));
         }
      }
   }
}
