using EvteTo.VimAutomation.Sdk.Types.V1;

namespace EvteTo.VimAutomation.ViCore.Types.V1.Host.Profile
{
   /// <summary>
   /// A host profile: the configuration hosts are checked against or given; ReferenceHostId is the Id
   /// of its reference host, if any.
   /// </summary>
   public interface VMHostProfile : VIObject
   {
      string Description { get; }

      string ReferenceHostId { get; }
   }
}
