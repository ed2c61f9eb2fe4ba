using EvteTo.VimAutomation.Sdk.Types.V1;

namespace EvteTo.VimAutomation.ViCore.Types.V1.Host
{
   /// <summary>
   /// A service of a host: Key names it, Running tells whether it runs, Required whether the host
   /// needs it running.
   /// </summary>
   public interface HostService : VIObjectCore
   {
      string Key { get; }

      string Label { get; }

      bool Running { get; }

      bool Required { get; }
   }
}
