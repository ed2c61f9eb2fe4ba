using System;
using System.Collections.Generic;
using System.Linq;
using System.Management.Automation;
using System.Reflection;

namespace EvteTo.VimAutomation.Sdk.Util10Ps.BaseCmdlet
{
   /// <summary>
   /// The values of a command's parameters as the command line gave them: after each pipeline object
   /// the parameters that the work changed (such as a placeholder the base settled) get them back, so
   /// that the next object starts from the command line. A parameter whose setter does more than keep
   /// the value (marks it given, warns) stays on the skip list.
   /// </summary>
   public class ParameterBackupHelper
   {
      private readonly Cmdlet _cmdlet;
      private readonly HashSet<string> _skipList = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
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
            .Where(p => p.IsDefined(typeof(ParameterAttribute)) && p.CanRead && p.CanWrite && !_skipList.Contains(p.Name))
            .Select(p => new KeyValuePair<PropertyInfo, object>(p, p.GetValue(_cmdlet)))
            .ToList();
      }

      internal void Restore()
      {
         foreach (var backup in _backup.Where(b => !Equals(b.Key.GetValue(_cmdlet), b.Value)))
         {
            backup.Key.SetValue(_cmdlet, backup.Value);
         }
      }
   }
}
