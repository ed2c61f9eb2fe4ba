using EvteTo.VimAutomation.Sdk.Types.V1;
using EvteTo.VimAutomation.ViCore.Interop.V1;

namespace EvteTo.VimAutomation.ViCore.Impl.V1
{
   /// <summary>
   /// An object the module hands out, with the client of its connection: Id is its id on its server,
   /// Uid that Id under the connection, keyed by the public type's name ("/VIServer=.../VMHost=Id/"). An
   /// object inside another one puts its key under the other's name (parentDn) instead.
   /// </summary>
   public abstract class VIObjectCoreImpl : VIObjectCoreInterop
   {
      private readonly VIAutomation _client;

      protected VIObjectCoreImpl(VIAutomation client, string id, string typeName, string parentDn = null, string key = null)
      {
         _client = client;
         Id = id;
         Uid = DistinguishedName.AppendRdn(parentDn ?? client.ConnectionId, typeName, key ?? id);
      }

      public string Id { get; }

      public string Uid { get; }

      // Reached through the inside view only.
      VIAutomation VIObjectCoreInterop.Client
      {
         get { return _client; }
      }

      public override bool Equals(object obj)
      {
         return obj is VIObjectCore other && other.Uid == Uid;
      }

      public override int GetHashCode()
      {
         return Uid.GetHashCode();
      }
   }

   /// <summary>
   /// An inventory object as the module hands it out: the server's view as it was when read. Its Id is
   /// the view's managed object reference ("Type-value").
   /// </summary>
   public abstract class VIObjectImpl<TView> : VIObjectCoreImpl, VIObjectInterop where TView : Vim.ManagedEntity
   {
      protected VIObjectImpl(VIAutomation client, TView view, string typeName) : base(client, view.MoRef.ToString(), typeName)
      {
         View = view;
      }

      internal TView View { get; }

      public string Name
      {
         get { return View.Name; }
      }

      public override string ToString()
      {
         return Name;
      }
   }
}
