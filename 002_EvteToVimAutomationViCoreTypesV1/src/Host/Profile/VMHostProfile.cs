using EvteTo.VimAutomation.Sdk.Types.V1;

namespace EvteTo.VimAutomation.ViCore.Types.V1.Host.Profile
{
   /// <summary>
   /// A host profile: the configuration hosts are checked against or given.
   /// </summary>
   public interface VMHostProfile : VIObject
   {
   }
}
