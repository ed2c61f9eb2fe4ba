namespace EvteTo.VimAutomation.ViCore.Types.V1
{
   /// <summary>
   /// The module's settings at one scope; a null value is not set at that scope.
   /// </summary>
   public class ModuleConfiguration
   {
      public ConfigurationScope Scope { get; set; }

      public ProxyPolicy? ProxyPolicy { get; set; }

      public DefaultVIServerMode? DefaultVIServerMode { get; set; }

      public bool? ParticipateInCEIP { get; set; }

      public ProxyPolicy? CEIPDataTransferProxyPolicy { get; set; }

      public bool? DisplayDeprecationWarnings { get; set; }

      public BadCertificateAction InvalidCertificateAction { get; set; }

      public int? WebOperationTimeoutSeconds { get; set; }

      public string VMConsoleWindowBrowser { get; set; }
   }
}
