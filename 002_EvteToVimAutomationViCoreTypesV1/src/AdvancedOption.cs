using EvteTo.VimAutomation.ViCore.Types.V1.Inventory;

namespace EvteTo.VimAutomation.ViCore.Types.V1
{
   /// <summary>
   /// An option of where a VM's files go on a datastore cluster (see its subclasses).
   /// </summary>
   public abstract class AdvancedOption
   {
   }

   /// <summary>
   /// The VM's files stay on other datastores of the datastore cluster than those of these VMs.
   /// </summary>
   public class SdrsVMAntiAffinityRule : AdvancedOption
   {
      public SdrsVMAntiAffinityRule(params VirtualMachine[] vm)
      {
         VM = vm;
      }

      public VirtualMachine[] VM { get; }
   }

   /// <summary>
   /// The VM's disks of these names ("Hard disk 1", ...) each go on a datastore of their own.
   /// </summary>
   public class SdrsVMDiskAntiAffinityRule : AdvancedOption
   {
      public SdrsVMDiskAntiAffinityRule(params string[] diskIdentifier)
      {
         DiskIdentifier = diskIdentifier;
      }

      public string[] DiskIdentifier { get; }
   }
}
