using EvteTo.VimAutomation.Sdk.Types.V1;
using EvteTo.VimAutomation.ViCore.Interop.V1;

namespace EvteTo.VimAutomation.ViCore.Impl.V1
{
   /// <summary>
   /// An object as the module hands it out, as it was when read, with the client of its connection. Its Uid is its Id
   /// under the Uid of what it belongs to (its connection, or the object that holds it), keyed by the public type's
   /// name ("/VIServer=.../VMHost=Id/").
   /// </summary>
   public abstract class VIObjectImpl : VIObjectInterop
   {
      private readonly VIAutomation _client;

      protected VIObjectImpl(VIAutomation client, string parentUid, string typeName, string id, string name)
      {
         _client = client;
         Id = id;
         Name = name;
         Uid = DistinguishedName.AppendRdn(parentUid, typeName, id);
      }

      public string Name { get; }

      public string Id { get; }

      public string Uid { get; }

      // Left out of what PowerShell shows.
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

      public override string ToString()
      {
         return Name;
      }
   }

   /// <summary>
   /// An inventory object: the server's view, whose Id is the view's managed object reference ("Type-value"), under
   /// its connection.
   /// </summary>
   public abstract class VIObjectImpl<TView> : VIObjectImpl where TView : Vim.ManagedEntity
   {
      protected VIObjectImpl(VIAutomation client, TView view, string typeName)
         : base(client, client.ConnectionId, typeName, view.MoRef.ToString(), view.Name)
      {
         View = view;
      }

      internal TView View { get; }
   }
}
