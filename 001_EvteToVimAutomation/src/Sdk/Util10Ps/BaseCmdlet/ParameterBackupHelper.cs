using System.Collections.Generic;
using System.Linq;
using System.Management.Automation;
using System.Reflection;

namespace EvteTo.VimAutomation.Sdk.Util10Ps.BaseCmdlet
{
   /// <summary>
   /// Keeps the values of the command's parameters as they were bound before the first pipeline
   /// input, and puts back those that the work on one input changed, so that the next input starts
   /// from them. Properties whose setters do more than keep the value (such as noting that the
   /// parameter was given) are skipped.
   /// </summary>
   public class ParameterBackupHelper
   {
      private readonly Cmdlet _cmdlet;
      private readonly HashSet<string> _skipped = new HashSet<string>();
      private Dictionary<PropertyInfo, object> _values;

      public ParameterBackupHelper(Cmdlet cmdlet)
      {
         _cmdlet = cmdlet;
      }

      public void SetPropertySkipList(params string[] propertyNames)
      {
         _skipped.UnionWith(propertyNames);
      }

      internal void Backup()
      {
         _values = _cmdlet.GetType().GetProperties()
            .Where(p => p.IsDefined(typeof(ParameterAttribute)) && p.CanRead && p.CanWrite && !_skipped.Contains(p.Name))
            .ToDictionary(p => p, p => p.GetValue(_cmdlet));
      }

      internal void Restore()
      {
         foreach (var value in _values ?? new Dictionary<PropertyInfo, object>())
         {
            if (!ReferenceEquals(value.Key.GetValue(_cmdlet), value.Value))
            {
               value.Key.SetValue(_cmdlet, value.Value);
            }
         }
      }
   }
}
