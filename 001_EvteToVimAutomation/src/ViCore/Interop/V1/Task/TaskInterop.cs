/*
 * Gives the module's task type the SDK's task interface together with VIObjectCoreInterop.
 */
namespace EvteTo.VimAutomation.ViCore.Interop.V1.Task
{
   public interface TaskInterop : EvteTo.VimAutomation.Sdk.Interop.V1.Task.TaskInterop, VIObjectCoreInterop
   {
   }
}
