using System.Management.Automation.Runspaces;
using System.Runtime.CompilerServices;

namespace EvteTo.VimAutomation.ViCore.Util10
{
   /// <summary>
   /// A value kept for each PowerShell session (runspace) of the process, made on first use.
   /// </summary>
   internal class SessionScoped<T> where T : class, new()
   {
      private static readonly object NoSession = new object();
      private readonly ConditionalWeakTable<object, T> _values = new ConditionalWeakTable<object, T>();

      internal T Value
      {
         get { return _values.GetValue(Runspace.DefaultRunspace ?? NoSession, _ => new T()); }
      }
   }
}
