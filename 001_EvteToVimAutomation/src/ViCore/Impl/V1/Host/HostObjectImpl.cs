using EvteTo.VimAutomation.ViCore.Interop.V1;

namespace EvteTo.VimAutomation.ViCore.Impl.V1.Host
{
   /// <summary>
   /// An object of a host's configuration (a switch, a port group, a NIC, a LUN or a LUN's path) as it was when read,
   /// named by its key there: not an entity of the inventory, so its Id is "Type-key" and its Uid is under the Uid of
   /// the object it belongs to ("/VIServer=.../VMHost=HostSystem-host-1/VirtualSwitch=VirtualSwitch-vSwitch0/").
   /// </summary>
   public abstract class HostObjectImpl<TView> : VIObjectCoreImpl, VIObjectInterop
   {
      protected HostObjectImpl(VIObjectInterop owner, TView view, string typeName, string key)
         : base(owner.Client, typeName + "-" + key, typeName, owner.Uid)
      {
         View = view;
         Name = key;
      }

      internal TView View { get; }

      public string Name { get; }

      public override string ToString()
      {
         return Name;
      }
   }
}
