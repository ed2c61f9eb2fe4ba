using System;
using System.Management.Automation;
using System.Net;

namespace EvteTo.VimAutomation.Sdk.Util10Ps.BaseCmdlet
{
   /// <summary>
   /// A SecureString parameter also takes plain text, as typed at the prompt.
   /// </summary>
   [AttributeUsage(AttributeTargets.Property | AttributeTargets.Field)]
   public class SecureStringArgumentTransformationAttribute : ArgumentTransformationAttribute
   {
      public override object Transform(EngineIntrinsics engineIntrinsics, object inputData)
      {
         object value = inputData is PSObject psObject ? psObject.BaseObject : inputData;
         return value is string text ? new NetworkCredential(string.Empty, text).SecurePassword : value;
      }
   }
}
