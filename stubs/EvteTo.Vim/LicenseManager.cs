// Stands in for the platform's web-services client library: the host's licence manager and what a host does on its calls.
using System;
using System.Linq;

namespace EvteTo.Vim
{
   public partial class LicenseManager : ViewBase
   {
      public LicenseManager(VimClient client, ManagedObjectReference moRef) : base(client, moRef)
      {
      }

      // The licence in use comes first.
      public LicenseManagerLicenseInfo[] Licenses { get; set; }

      // Its expirationDate property is the end of the host's evaluation period.
      public LicenseManagerEvaluationInfo Evaluation { get; set; }

      // Puts one of the host's licences in use; the evaluation licence (edition "eval") puts the host back in
      // evaluation mode, which ends on the date the host already has. An expired licence or evaluation is refused.
      public LicenseManagerLicenseInfo UpdateLicense(string licenseKey, KeyAnyValue[] labels)
      {
         return (LicenseManagerLicenseInfo)DynamicData.Copy(Invoke<LicenseManager, LicenseManagerLicenseInfo>(manager =>
         {
            var used = manager.Licenses.FirstOrDefault(l => l.LicenseKey == licenseKey)
               ?? throw new VimFaultException("InvalidLicense", $"The licence key '{licenseKey}' is not valid for this host.");
            bool evaluation = used.EditionKey == "eval";
            var ends = (evaluation ? manager.Evaluation.Properties : used.Properties).FirstOrDefault(p => p.Key == "expirationDate")?.Value as DateTime?;
            if (ends <= DateTime.UtcNow)
            {
               throw new VimFaultException("LicenseExpired", evaluation
                  ? $"The evaluation period of this host ended on {ends:yyyy-MM-dd HH:mm:ss} UTC; it cannot return to evaluation mode."
                  : $"The licence '{used.Name}' expired on {ends:yyyy-MM-dd HH:mm:ss} UTC.");
            }
            manager.Licenses = new[] { used }.Concat(manager.Licenses.Where(l => l != used)).ToArray();
            return used;
         }));
      }
   }
}
