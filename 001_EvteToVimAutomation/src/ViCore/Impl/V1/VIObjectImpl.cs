using EvteTo.VimAutomation.Sdk.Types.V1;
using EvteTo.VimAutomation.ViCore.Interop.V1;

namespace EvteTo.VimAutomation.ViCore.Impl.V1
{
   /// <summary>
   /// An object of a server as the module hands it out, with the client of its connection; objects are
   /// equal when their Uids are.
   /// </summary>
   public abstract class VIObjectImpl : VIObjectInterop
   {
      private readonly VIAutomation _client;

      protected VIObjectImpl(VIAutomation client)
      {
         _client = client;
      }

      public abstract string Name { get; }

      public abstract string Id { get; }

      public string Uid { get; protected set; }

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
   /// An inventory object as the module hands it out: the server's view as it was when read, with the
   /// client of its connection. Its Id is the view's managed object reference ("Type-value"), its Uid
   /// that Id under the connection, keyed by the public type's name ("/VIServer=.../VMHost=Id/").
   /// </summary>
   public abstract class VIObjectImpl<TView> : VIObjectImpl where TView : Vim.ManagedEntity
   {
      protected VIObjectImpl(VIAutomation client, TView view, string typeName) : base(client)
      {
         View = view;
         Uid = DistinguishedName.AppendRdn(client.ConnectionId, typeName, Id);
      }

      internal TView View { get; }

      public override string Name
      {
         get { return View.Name; }
      }

      public override string Id
      {
         get { return View.MoRef.ToString(); }
      }
   }
}
