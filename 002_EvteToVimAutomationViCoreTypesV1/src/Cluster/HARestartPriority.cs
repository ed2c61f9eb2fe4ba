namespace EvteTo.VimAutomation.ViCore.Types.V1.Cluster
{
   /// <summary>
   /// How early high availability restarts a VM after its host failed; ClusterRestartPriority takes
   /// the cluster's setting.
   /// </summary>
   public enum HARestartPriority
   {
      Disabled,
      Lowest,
      Low,
      Medium,
      High,
      Highest,
      ClusterRestartPriority,
   }
}
