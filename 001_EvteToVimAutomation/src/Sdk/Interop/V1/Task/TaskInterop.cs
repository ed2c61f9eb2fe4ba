namespace EvteTo.VimAutomation.Sdk.Interop.V1.Task
{
   public interface TaskInterop : EvteTo.VimAutomation.Sdk.Types.V1.Task, VIObjectCoreInterop
   {
      /// <summary>
      /// Blocks until the task ends; throws a VimException when the task failed.
      /// </summary>
      void Wait();
   }
}
