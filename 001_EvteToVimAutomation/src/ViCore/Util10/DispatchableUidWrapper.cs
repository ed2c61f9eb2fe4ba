using EvteTo.VimAutomation.Sdk.Types.V1;
using EvteTo.VimAutomation.ViCore.Interop.V1;

namespace EvteTo.VimAutomation.ViCore.Util10
{
   /// <summary>
   /// An object known by its Uid alone, which the base hands to the work of the connection its Uid
   /// names. Its Id is the value of the Uid's last part, its client that of the connection.
   /// </summary>
   public class DispatchableUidWrapper : VIObjectCoreInterop
   {
      public DispatchableUidWrapper(string uid)
      {
         Uid = uid;
      }

      public string Uid { get; }

      public string Id
      {
         get { return Uid.TrimEnd('/').Substring(Uid.TrimEnd('/').LastIndexOf('=') + 1); }
      }

      public VIAutomation Client
      {
         get { return ViCoreServiceFactory.ViCoreService.ClientManager.GetClientByConnectionId(DistinguishedName.GetConnectionDn(Uid)); }
      }
   }
}
