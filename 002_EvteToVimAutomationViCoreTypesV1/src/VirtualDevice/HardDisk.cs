namespace EvteTo.VimAutomation.ViCore.Types.V1.VirtualDevice
{
   /// <summary>
   /// A virtual disk, backed by its file on a datastore ("[datastore1] web01/web01.vmdk").
   /// </summary>
   public interface HardDisk : VirtualDevice
   {
      string Filename { get; }

      decimal CapacityGB { get; }
   }
}
