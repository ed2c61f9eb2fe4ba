/*
 * Folders, datacenters, clusters, hosts and resource pools go through VIContainerInterop, while
 * virtual machines and templates extend VIObjectInterop directly.
 */
using EvteTo.VimAutomation.ViCore.Types.V1.Inventory;

namespace EvteTo.VimAutomation.ViCore.Interop.V1.Inventory
{
   // The inside views of the inventory's objects.

   public interface VIContainerInterop : VIContainer, VIObjectInterop
   {
   }

   public interface FolderInterop : Folder, VIContainerInterop
   {
   }

   public interface DatacenterInterop : Datacenter, VIContainerInterop
   {
   }

   public interface ClusterInterop : Cluster, VIContainerInterop
   {
   }

   public interface VMHostInterop : VMHost, VIContainerInterop
   {
   }

   public interface ResourcePoolInterop : ResourcePool, VIContainerInterop
   {
   }

   /// <summary>
   /// A VM view is no container, so it cannot be passed where a VIContainerInterop location is
   /// asked for.
   /// </summary>
   public interface VirtualMachineInterop : VirtualMachine, VIObjectInterop
   {
   }

   public interface TemplateInterop : Template, VIObjectInterop
   {
   }
}
