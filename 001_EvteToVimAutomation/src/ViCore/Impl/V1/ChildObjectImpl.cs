using EvteTo.VimAutomation.Sdk.Types.V1;
using EvteTo.VimAutomation.ViCore.Interop.V1;

namespace EvteTo.VimAutomation.ViCore.Impl.V1
{
   /// <summary>
   /// An object of a server that is no inventory entity (a host's service or PCI device, a VM's start
   /// policy, an alarm, ...): its Uid is its Id under the Uid of the object it belongs to, or under the
   /// connection for the server's own objects.
   /// </summary>
   public abstract class ChildObjectImpl : VIObjectCoreInterop
   {
      private readonly VIAutomation _client;

      protected ChildObjectImpl(VIAutomation client, string parentUid, string typeName, string id)
      {
         _client = client;
         Id = id;
         Uid = DistinguishedName.AppendRdn(parentUid ?? client.ConnectionId, typeName, id);
      }

      public string Id { get; }

      public string Uid { get; }

      // Left out of what PowerShell shows.
      VIAutomation VIObjectCoreInterop.Client
      {
         get { return _client; }
      }
   }
}
