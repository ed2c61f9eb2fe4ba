using System.Collections.Generic;
using EvteTo.VimAutomation.ViCore.Types.V1.DatastoreManagement;
using EvteTo.VimAutomation.ViCore.Types.V1.Inventory;

namespace EvteTo.VimAutomation.ViCore.Types.V1.RelatedObject
{
   /// <summary>
   /// Objects from outside the module that know their related inventory objects. The Get cmdlets take
   /// them through their RelatedObject parameter and write what the To... method returns; a lookup that
   /// fails throws a VimException.
   /// </summary>
   public interface DatacenterRelatedObjectBase
   {
   }

   public interface DatacenterRelatedObject : DatacenterRelatedObjectBase
   {
      IEnumerable<Datacenter> ToDatacenter();
   }

   public interface ClusterRelatedObjectBase
   {
   }

   public interface ClusterRelatedObject : ClusterRelatedObjectBase
   {
      IEnumerable<Inventory.Cluster> ToCuster();
   }

   public interface VMHostRelatedObjectBase
   {
   }

   public interface VMHostRelatedObject : VMHostRelatedObjectBase
   {
      IEnumerable<VMHost> ToVMHost();
   }

   public interface DatastoreClusterRelatedObjectBase
   {
   }

   public interface DatastoreClusterRelatedObject : DatastoreClusterRelatedObjectBase
   {
      IEnumerable<DatastoreCluster> ToDatastoreCluster();
   }
}
