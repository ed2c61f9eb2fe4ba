using System;

namespace EvteTo.VimAutomation.ViCore.Types.V1
{
   /// <summary>
   /// Configuration Scope
   /// </summary>
   [Flags]
   public enum ConfigurationScope
   {
      /// <summary>
      /// Local scope
      /// </summary>
      Session = 1,

      /// <summary>
      /// User scope
      /// </summary>
      User = 2,

      /// <summary>
      /// Global scope
      /// </summary>
      AllUsers = 4,
   }

   /// <summary>
   /// Proxy policy
   /// </summary>
   public enum ProxyPolicy
   {
      /// <summary>
      /// Do not use a proxy, use a direct connection
      /// </summary>
      NoProxy = 0,

      /// <summary>
      /// Use the system proxy.
      /// </summary>
      UseSystemProxy = 1,
   }

   /// <summary>
   /// Specifies what to do when the SSL certificate is not trusted.
   /// </summary>
   public enum BadCertificateAction
   {
      /// <summary>
      /// Fail connection attempts when encountering an invalid certificate. If set at session scope,
      /// the non-session scope value is ignored.
      /// </summary>
      Fail = 1,

      /// <summary>
      /// Prompt the user about what to do when encountering an invalid certificate.
      /// If set at session scope, the non-session scope value is ignored.
      /// </summary>
      Prompt = 2,

      /// <summary>
      /// Issue a warning but proceed with connection operation when encountering an invalid certificate.
      /// If set at session scope, the non-session scope value is ignored.
      /// </summary>
      Warn = 3,

      /// <summary>
      /// Ignore invalid certificates entirely and proceed with the connection operation.
      /// If set at session scope, the non-session scope value is ignored.
      /// </summary>
      Ignore = 4,

      /// <summary>
      /// No explicit value set. This is the default value at all scopes.
      /// </summary>
      Unset = 0,
   }

   /// <summary>
   /// Action to take when prompted for resolution.
   /// </summary>
   public enum PromptAction
   {
      /// <summary>
      /// Deny the requested action.
      /// </summary>
      Deny = 0,

      /// <summary>
      /// Approve the requested action to proceed one time.
      /// </summary>
      Once = 1,

      /// <summary>
      /// Approve the requested action to proceed always.
      /// </summary>
      Always = 2,

      /// <summary>
      /// Approve the requested action to proceed to complete all.
      /// </summary>
      All = 3,
   }
}
