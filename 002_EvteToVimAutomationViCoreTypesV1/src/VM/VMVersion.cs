namespace EvteTo.VimAutomation.ViCore.Types.V1.VM
{
   /// <summary>
   /// The virtual hardware version of a VM.
   /// </summary>
   public enum VMVersion
   {
      v4 = 4,
      v7 = 7,
      v8,
      v9,
      v10,
      v11,
      v12,
      v13,
      v14,
      v15,
      v17 = 17,
      v18,
      v19,
   }
}
