namespace EvteTo.VimAutomation.Sdk.Types.V1
{
   /// <summary>
   /// A named object of a server. Id is declared here too, so that typeof(VIObject).GetProperty("Id")
   /// finds it.
   /// </summary>
   public interface VIObject : VIObjectCore, NamedObject
   {
      new string Id { get; }

      new string Name { get; }
   }

   /// <summary>
   /// Anything with a name, as confirmation messages list the objects they act on.
   /// </summary>
   public interface NamedObject
   {
      string Name { get; }
   }
}
