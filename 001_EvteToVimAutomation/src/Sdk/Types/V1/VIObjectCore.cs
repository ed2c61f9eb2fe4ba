namespace EvteTo.VimAutomation.Sdk.Types.V1
{
   /// <summary>
   /// An object of a server: Id is its id on that server, Uid its distinguished name, which starts
   /// with the distinguished name of its connection (see DistinguishedName).
   /// </summary>
   public interface VIObjectCore
   {
      string Id { get; }

      string Uid { get; }
   }

   /// <summary>
   /// A connection to a server; its Uid is the connection id its objects' Uids start with.
   /// </summary>
   public interface VIConnection : VIObjectCore
   {
      string Name { get; }

      bool IsConnected { get; }
   }

   public enum TaskState
   {
      Running,
      Success,
      Error,
   }

   /// <summary>
   /// A server task a cmdlet started; Result holds what it produced once it succeeded.
   /// </summary>
   public interface Task : VIObjectCore
   {
      TaskState State { get; }

      object Result { get; }
   }
}
