namespace EvteTo.VimAutomation.ViCore.Types.V1.Cluster
{
   /// <summary>
   /// How far the cluster's resource scheduler places and moves a VM by itself; AsSpecifiedByCluster
   /// takes the cluster's setting.
   /// </summary>
   public enum DrsAutomationLevel
   {
      AsSpecifiedByCluster,
      Disabled,
      Manual,
      PartiallyAutomated,
      FullyAutomated,
   }
}
