namespace EvteTo.VimAutomation.Sdk.Types.V1
{
   /// <summary>
   /// A named object of a server. Id is declared here too, so that typeof(VIObject).GetProperty("Id")
   /// finds it.
   /// </summary>
   public interface VIObject : VIObjectCore
   {
      new string Id { get; }

      string Name { get; }
   }
}
