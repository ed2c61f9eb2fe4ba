// Stands in for the platform's web-services client library: the reference to an object on the server.
namespace EvteTo.Vim
{
   public partial class ManagedObjectReference
   {
      public ManagedObjectReference()
      {
      }

      public ManagedObjectReference(string type, string value)
      {
         Type = type;
         Value = value;
      }

      public string Type { get; set; }

      public string Value { get; set; }

      public override string ToString() => Type + "-" + Value;

      public override bool Equals(object obj) => obj is ManagedObjectReference other && other.Type == Type && other.Value == Value;

      public override int GetHashCode() => ToString().GetHashCode();
   }
}
