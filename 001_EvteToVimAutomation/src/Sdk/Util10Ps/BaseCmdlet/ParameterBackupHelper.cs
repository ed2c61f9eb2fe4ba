using System;
using System.Collections.Generic;
using System.Linq;
using System.Management.Automation;
using System.Reflection;

namespace EvteTo.VimAutomation.Sdk.Util10Ps.BaseCmdlet
{
   /// <summary>
   /// Keeps the values the command line gave the parameters and puts back, after each pipeline
   /// record, those the work changed, so that the next record starts from them (PowerShell itself
   /// resets the parameters it binds from the pipeline, but not what the work moved into a pipeline
   /// parameter, such as New-VM's host into ResourcePool). Parameters on the skip list are left alone:
   /// their setters record that they were given, which putting a value back would fake.
   /// </summary>
   public class ParameterBackupHelper
   {
      private readonly BaseCmdlet _cmdlet;
      private readonly HashSet<string> _skipList = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
      private Dictionary<PropertyInfo, object> _values = new Dictionary<PropertyInfo, object>();

      public ParameterBackupHelper(BaseCmdlet cmdlet)
      {
         _cmdlet = cmdlet;
      }

      public void SetPropertySkipList(params string[] propertyNames)
      {
         _skipList.UnionWith(propertyNames);
      }

      internal void Backup()
      {
         _values = _cmdlet.GetType().GetProperties()
            .Where(p => p.CanWrite && !_skipList.Contains(p.Name) && p.GetCustomAttributes<ParameterAttribute>().Any())
            .ToDictionary(p => p, p => p.GetValue(_cmdlet));
      }

      internal void Restore()
      {
         foreach (var saved in _values.Where(saved => !Equals(saved.Key.GetValue(_cmdlet), saved.Value)))
         {
            _cmdlet.SetParameter(saved.Key, saved.Value);
         }
      }
   }
}
