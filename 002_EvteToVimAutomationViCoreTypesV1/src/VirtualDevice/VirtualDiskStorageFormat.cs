namespace EvteTo.VimAutomation.ViCore.Types.V1.VirtualDevice
{
   /// <summary>
   /// How a virtual disk takes its space: as it is written (Thin), all at once (Thick), or all at once
   /// and zeroed (EagerZeroedThick).
   /// </summary>
   public enum VirtualDiskStorageFormat
   {
      Thin,
      Thick,
      EagerZeroedThick,
   }
}
