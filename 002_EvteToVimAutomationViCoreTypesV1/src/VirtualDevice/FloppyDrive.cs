namespace EvteTo.VimAutomation.ViCore.Types.V1.VirtualDevice
{
   /// <summary>
   /// A virtual floppy drive; FloppyImagePath is the image file it holds, if any.
   /// </summary>
   public interface FloppyDrive : VirtualDevice
   {
      string FloppyImagePath { get; }
   }
}
