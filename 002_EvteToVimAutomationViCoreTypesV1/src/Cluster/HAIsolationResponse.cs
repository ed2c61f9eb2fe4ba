namespace EvteTo.VimAutomation.ViCore.Types.V1.Cluster
{
   /// <summary>
   /// What becomes of a VM whose host lost contact with the rest of the cluster; AsSpecifiedByCluster
   /// takes the cluster's setting.
   /// </summary>
   public enum HAIsolationResponse
   {
      AsSpecifiedByCluster,
      PowerOff,
      DoNothing,
      Shutdown,
   }
}
