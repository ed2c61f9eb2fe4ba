using EvteTo.VimAutomation.Sdk.Types.V1;
using EvteTo.VimAutomation.ViCore.Interop.V1;

namespace EvteTo.VimAutomation.ViCore.Impl.V1
{
   /// <summary>
   /// An object of a server as the module hands it out: the server's view as it was when read, with the
   /// client of its connection. Its Id is the view's managed object reference ("Type-value"), its Uid
   /// that Id under the connection, keyed by the public type's name ("/VIServer=.../VMHost=Id/").
   /// </summary>
   public abstract class VIObjectImpl<TView> : VIObjectInterop where TView : Vim.ViewBase
   {
      private readonly VIAutomation _client;

      protected VIObjectImpl(VIAutomation client, TView view, string typeName)
      {
         _client = client;
         View = view;
         Uid = DistinguishedName.AppendRdn(client.ConnectionId, typeName, Id);
      }

      internal TView View { get; }

      public virtual string Name
      {
         get { return (View as Vim.ManagedEntity)?.Name; }
      }

      public string Id
      {
         get { return View.MoRef.ToString(); }
      }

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
}
