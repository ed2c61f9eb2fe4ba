using System.Collections.Generic;
using System.Linq;
using System.Management.Automation;
using System.Reflection;

namespace EvteTo.VimAutomation.Sdk.Util10Ps.BaseCmdlet
{
   /// <summary>
   /// Keeps the values the command's parameters had when its pipeline began and puts back those that changed after
   /// each input object, so that what the base settled for one object (a placeholder of a parameter left out) is
   /// settled again for the next. The skip list names parameters whose setters record that they were given, which
   /// setting them again would do.
   /// </summary>
   public class ParameterBackupHelper
   {
      private readonly Cmdlet _cmdlet;
      private readonly HashSet<string> _skipList = new HashSet<string>();
      private List<KeyValuePair<PropertyInfo, object>> _backup = new List<KeyValuePair<PropertyInfo, object>>();

      public ParameterBackupHelper(Cmdlet cmdlet)
      {
         _cmdlet = cmdlet;
      }

      public void SetPropertySkipList(params string[] propertyNames)
      {
         _skipList.UnionWith(propertyNames);
      }

      internal void Backup()
      {
         _backup = _cmdlet.GetType().GetProperties()
            .Where(p => p.IsDefined(typeof(ParameterAttribute)) && p.CanWrite && !_skipList.Contains(p.Name))
            .Select(p => new KeyValuePair<PropertyInfo, object>(p, p.GetValue(_cmdlet)))
            .ToList();
      }

      internal void Restore()
      {
         foreach (var value in _backup.Where(value => !Equals(value.Key.GetValue(_cmdlet), value.Value)))
         {
            value.Key.SetValue(_cmdlet, value.Value);
         }
      }
   }
}
