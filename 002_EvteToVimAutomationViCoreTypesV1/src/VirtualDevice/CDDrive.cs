namespace EvteTo.VimAutomation.ViCore.Types.V1.VirtualDevice
{
   /// <summary>
   /// A virtual CD/DVD drive; IsoPath is the image file it holds, if any.
   /// </summary>
   public interface CDDrive : VirtualDevice
   {
      string IsoPath { get; }
   }
}
