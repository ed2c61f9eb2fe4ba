/*
 * Defines an exception that adds a host name and a certificate thumbprint to the fields
 * VimException already carries. Both extra values are settable properties, so a handler can read
 * or overwrite them after construction.
 */
using System;
using EvteTo.VimAutomation.Sdk.Types.V1.ErrorHandling.VimException;

namespace EvteTo.VimAutomation.ViCore.Types.V1.ErrorHandling
{
   public class InvalidCertificateException : VimException
   {
      private string _certificateThumbprint;

      public string CertificateThumbprint
      {
         get { return _certificateThumbprint; }
         set { _certificateThumbprint = value; }
      }

      private string _host;

      public string Host
      {
         get { return _host; }
         set { _host = value; }
      }

      /// <summary>
      /// Callers cannot choose the severity, because it is always passed to the base as Warning.
      /// The other shared arguments are forwarded unchanged.
      /// </summary>
      public InvalidCertificateException(string errorId, ErrorCategory errorCategory, string message, Object targetObject, Exception innerException, string recommendedAction, string connectionId, string host, string certificateThumbprint)
         : base(errorId, errorCategory, message, VimExceptionSeverity.Warning, targetObject, innerException, recommendedAction, connectionId)
      {
         CertificateThumbprint = certificateThumbprint;
         Host = host;
      } //InvalidCertificateException          
      
   } //InvalidCertificateException
} //namespace EvteTo.VimAutomation.ViCore.Types.V1.ErrorHandling
