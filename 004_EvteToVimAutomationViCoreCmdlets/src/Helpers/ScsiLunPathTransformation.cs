using System;
using System.Management.Automation;
using EvteTo.VimAutomation.ViCore.Types.V1.Host.Storage.Scsi;

namespace EvteTo.VimAutomation.ViCore.Cmdlets.Commands.Helpers
{
   /// <summary>
   /// A LUN path parameter also takes the name of a path, which is looked up among the paths of each LUN the command
   /// works on: the name becomes a StringWrapperScsiLunPath.
   /// </summary>
   [AttributeUsage(AttributeTargets.Property | AttributeTargets.Field)]
   public class ScsiLunPathTransformationAttribute : ArgumentTransformationAttribute
   {
      public override object Transform(EngineIntrinsics engineIntrinsics, object inputData)
      {
         object value = inputData is PSObject psObject ? psObject.BaseObject : inputData;
         return value is string name ? new StringWrapperScsiLunPath(name) : inputData;
      }
   }

   /// <summary>
   /// The name of a path, not yet looked up.
   /// </summary>
   public class StringWrapperScsiLunPath : ScsiLunPath
   {
      public StringWrapperScsiLunPath(string name)
      {
         String = name;
      }

      public string String { get; }

      public string Name
      {
         get { return String; }
      }

      public string Id
      {
         get { return null; }
      }

      public string Uid
      {
         get { return null; }
      }

      public ScsiLun ScsiLun
      {
         get { return null; }
      }

      public ScsiLunPathState State
      {
         get { return default; }
      }

      public bool Preferred
      {
         get { return false; }
      }

      public override string ToString()
      {
         return String;
      }
   }
}
