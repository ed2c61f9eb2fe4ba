/*
 * Holds one core service instance, created once when the class initialises.
 */
using EvteTo.VimAutomation.ViCore.Impl.V1;

namespace EvteTo.VimAutomation.ViCore.Interop.V1
{
   public static class ViCoreServiceFactory
   {
      public static ViCoreService ViCoreService { get; } = new ViCoreServiceImpl();
   }
}
