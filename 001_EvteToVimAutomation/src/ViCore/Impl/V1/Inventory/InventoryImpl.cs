/*
 * Wraps each inventory view of the server in an object of one kind, passing the client, the view
 * and a kind name to the shared base. Only the host adds logic of its own: it derives its state
 * from the view's runtime data. Virtual machines and templates share one view type and differ only
 * in the kind name they pass.
 */
using EvteTo.VimAutomation.ViCore.Interop.V1;
using EvteTo.VimAutomation.ViCore.Interop.V1.Inventory;
using EvteTo.VimAutomation.ViCore.Types.V1.Host;

namespace EvteTo.VimAutomation.ViCore.Impl.V1.Inventory
{
   public class FolderImpl : VIObjectImpl<Vim.Folder>, FolderInterop
   {
      public FolderImpl(VIAutomation client, Vim.Folder view) : base(client, view, "Folder")
      {
      }
   }

   public class DatacenterImpl : VIObjectImpl<Vim.Datacenter>, DatacenterInterop
   {
      public DatacenterImpl(VIAutomation client, Vim.Datacenter view) : base(client, view, "Datacenter")
      {
      }
   }

   public class ClusterImpl : VIObjectImpl<Vim.ClusterComputeResource>, ClusterInterop
   {
      public ClusterImpl(VIAutomation client, Vim.ClusterComputeResource view) : base(client, view, "Cluster")
      {
      }
   }

   public class VMHostImpl : VIObjectImpl<Vim.HostSystem>, VMHostInterop
   {
      public VMHostImpl(VIAutomation client, Vim.HostSystem view) : base(client, view, "VMHost")
      {
      }

      /// <summary>
      /// Maintenance mode wins over the connection state, so a connected host in maintenance mode
      /// reports Maintenance, not Connected.
      /// </summary>
      public VMHostState State
      {
         get
         {
            if (View.Runtime.InMaintenanceMode)
            {
               return VMHostState.Maintenance;
            }
            switch (View.Runtime.ConnectionState)
            {
               case Vim.HostSystemConnectionState.connected:
                  return VMHostState.Connected;
               case Vim.HostSystemConnectionState.disconnected:
                  return VMHostState.Disconnected;
               // Any connection state other than connected or disconnected maps to NotResponding.
               default:
                  return VMHostState.NotResponding;
            }
         }
      }
   }

   public class ResourcePoolImpl : VIObjectImpl<Vim.ResourcePool>, ResourcePoolInterop
   {
      public ResourcePoolImpl(VIAutomation client, Vim.ResourcePool view) : base(client, view, "ResourcePool")
      {
      }
   }

   public class VirtualMachineImpl : VIObjectImpl<Vim.VirtualMachine>, VirtualMachineInterop
   {
      public VirtualMachineImpl(VIAutomation client, Vim.VirtualMachine view) : base(client, view, "VirtualMachine")
      {
      }
   }

   /// <summary>
   /// Built on the same view type as VirtualMachineImpl; only the kind "Template" tells the two
   /// apart.
   /// </summary>
   public class TemplateImpl : VIObjectImpl<Vim.VirtualMachine>, TemplateInterop
   {
      public TemplateImpl(VIAutomation client, Vim.VirtualMachine view) : base(client, view, "Template")
      {
      }
   }
}
