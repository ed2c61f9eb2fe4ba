namespace EvteTo.VimAutomation.ViCore.Types.V1.VM
{
   /// <summary>
   /// Where a VM's swap file goes: beside the VM's files, on the host's swap datastore, or as its host or
   /// cluster says.
   /// </summary>
   public enum VMSwapfilePolicy
   {
      WithVM,
      InHostDatastore,
      Inherit,
   }
}
