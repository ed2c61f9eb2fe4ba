/*
 * Decides whether a connection may go ahead after a server certificate fails validation, based on
 * the configured BadCertificateAction. Fail reports an error and stops. Prompt asks the user
 * through the validator's mediator; DoPromptAction then either reports the failure or records an
 * exception in TrustedCertificateStore for the session, the user or all users. Warn and Unset
 * write warnings and proceed, and Ignore proceeds silently. PromptForInvalidCertificateAction
 * builds the choice list, adding the all-users choice only for administrators, and shows it
 * through the PowerShell host UI. Choice array indices are the PromptAction values cast to int, so
 * a returned index casts straight back to an action.
 */
using System;
using System.Security.Principal;
using System.Threading;
using EvteTo.VimAutomation.Common.Util10Ps.Resources;
using EvteTo.VimAutomation.Sdk.Interop.V1;
using EvteTo.VimAutomation.Sdk.Types.V1.ErrorHandling.VimException;
using EvteTo.VimAutomation.ViCore.Interop.V1.Certificate;
using EvteTo.VimAutomation.ViCore.Types.V1;
using EvteTo.VimAutomation.ViCore.Types.V1.ErrorHandling;
using EvteTo.VimAutomation.ViCore.Util10.Certificate;
using System.Management.Automation.Host;
using System.Collections.ObjectModel;

namespace EvteTo.VimAutomation.ViCore.Util10Ps.Certificate
{
    /// <summary>
    /// Shared certificate helper class.
    /// </summary>
    public static class SharedCertificateHelper
    {
        #region Public static methods

        /// <summary>
        /// Prompts the user for action when specific certificate error occurs.
        /// </summary>
        public static bool PromptForInvalidCertificateActionCallback(
            BadCertificateAction badCertificateAction,
            IServerCertificateValidationManager certificateValidator)
        {
            // Starts as true, so Warn, Ignore and any unlisted action let the connection proceed
            // unless a branch clears it.
            var shouldProceedWithConnection = true;

            switch (badCertificateAction)
            {
                case BadCertificateAction.Fail:
                    // The error goes through ErrorService.ProcessError, and the branch then
                    // returns false whatever that call does.
                    FailWithInvalidCertificate(certificateValidator.Host, certificateValidator.CertificateThumbprint);
                    shouldProceedWithConnection = false;
                    break;

                case BadCertificateAction.Prompt:
                    // The chosen action is stored on the validator as well as acted on below.
                    certificateValidator.PromptActionSelected = certificateValidator.Mediator.PromptInvalidCertificateAction(
                        certificateValidator.WarningMessage);

                    shouldProceedWithConnection = DoPromptAction(
                        certificateValidator.PromptActionSelected, 
                        certificateValidator.Host, 
                        certificateValidator.CertificateThumbprint);
                    break;

                case BadCertificateAction.Warn:
                    // The validator's own warning comes first, followed on a new line by the fixed
                    // invalid-certificate warning text.
                    var warningMessage = string.Format(
                        "{0}\n{1}",
                        certificateValidator.WarningMessage,
                        Strings.Core_InvalidCertificate_Warning);

                    certificateValidator.Mediator.WriteValidationWarning(warningMessage);
                    break;

                case BadCertificateAction.Unset:
                    // Recursing with Warn writes the combined warning and always yields true. The
                    // extra Unset message is then written after it, so Unset behaves like Warn
                    // plus one more warning.
                    shouldProceedWithConnection = PromptForInvalidCertificateActionCallback(
                        BadCertificateAction.Warn, 
                        certificateValidator);

                    certificateValidator.Mediator.WriteValidationWarning(Strings.Core_InvalidCertificate_UnsetAction);
                    break;

                // Ignore and any value not matched above return true with no output.
                case BadCertificateAction.Ignore:
                default:
                    break;
            }

            return shouldProceedWithConnection;
        }

        /// <summary>
        /// Prompt the user for action when specific certificate error occurs.
        /// </summary>
        /// <param name="hostUi">UI that is used for the prompt</param>
        /// <returns>The id of selected user choice.</returns>
        public static PromptAction PromptForInvalidCertificateAction(
            System.Management.Automation.Host.PSHostUserInterface hostUi)
        {
            var userChoices = FillUserChoices();
            // Deny is both the default option shown to the host and the result returned when
            // hostUi is null or the prompt throws.
            var defaultChoice = PromptAction.Deny;

            if (hostUi != null)
            {
                try
                {
                    var chosenOption = hostUi.PromptForChoice(
                        Strings.Common_SharedCertificateHelper_PromptForInvalidCertificate_Title,
                        Strings.Common_SharedCertificateHelper_PromptForInvalidCertificate,
                        new Collection<ChoiceDescription>(userChoices),
                        (int)defaultChoice);

                    // Only a positive index replaces the default, so 0 or a negative value keeps
                    // Deny. For example, index 2 becomes whichever PromptAction has value 2,
                    // because FillUserChoices placed that action at index 2.
                    if (chosenOption > 0)
                    {
                        defaultChoice = (PromptAction)chosenOption;
                    }
                }
                catch (Exception e)
                {
                    // A failed prompt is wrapped with Terminating severity but handed to the
                    // non-terminating error path. If that call returns, the method still returns
                    // Deny.
                    var invalidChoice = new VimException(
                        "Core_InvalidCertificate_InvalidUserChoice",
                        ErrorCategory.ObjectNotFound,
                        Strings.Core_InvalidCertificate_InvalidUserChoice,
                        VimExceptionSeverity.Terminating,
                        null,
                        e,
                        null,
                        null);

                    var err = CoreServiceFactory.CoreService;
                    err.ErrorService.ProcessErrorEnsureNonTerminating(invalidChoice);
                }
            }

            return defaultChoice;
        }

        #endregion

        #region Private static methods

        /// <summary>
        /// Performs actions based on what the user selected.
        /// </summary>
        /// <param name="selectedAction">The user selected action.</param>
        /// <param name="host">Host for which the certificate will be accepted if neccassary.</param>
        /// <param name="certificateThumbprint">Thumbprint of the rejected certificate.</param>
        /// <returns>True/False.</returns>
        private static bool DoPromptAction(
            PromptAction selectedAction, 
            string host, 
            string certificateThumbprint)
        {
            // A selected action outside the four cases below leaves this true, so the connection
            // proceeds without recording anything.
            var shouldProceed = true;

            switch (selectedAction)
            {
                // Deny and stop
                case PromptAction.Deny:
                    FailWithInvalidCertificate(host, certificateThumbprint);
                    shouldProceed = false;

                    break;

                // Accept session
                case PromptAction.Once:
                    // Each accept case records the host and thumbprint pair at a different scope,
                    // then returns true.
                    TrustedCertificateStore.AddSessionCertificateException(host, certificateThumbprint);
                    break;

                // Accept user 
                case PromptAction.Always:
                    TrustedCertificateStore.AddUserCertificateException(host, certificateThumbprint);
                    break;

                // Accept for all users
                case PromptAction.All:
                    TrustedCertificateStore.AddCertificateExceptionForAllUsers(host, certificateThumbprint);
                    break;
            }

            return shouldProceed;
        }

        /// <summary>
        /// Writes an error with the failed action.
        /// </summary>
        /// <param name="host">Host for which the certificate was denied.</param>
        /// <param name="certificateThumbprint">Thumbprint of the rejected certificate.</param>
        private static void FailWithInvalidCertificate(string host, string certificateThumbprint)
        {
            // The host and the thumbprint are passed to the resource format string in that order.
            var description = string.Format(
                Strings.Core_InvalidCertificate_Fail, 
                host, 
                certificateThumbprint);

            // The host and thumbprint are also carried on the exception itself, besides appearing
            // in its description.
            var exception = new InvalidCertificateException(
                "Core_InvalidCertificate_Fail",
                ErrorCategory.SecurityError,
                description,
                null,
                null,
                null,
                null,
                host,
                certificateThumbprint);

            var err = CoreServiceFactory.CoreService;
            err.ErrorService.ProcessError(exception);
        }

        private static ChoiceDescription[] FillUserChoices()
        {
            // Three slots cover Deny, Once and Always. An administrator gets a fresh four-slot
            // array so the All choice has a place.
            var userChoices = new ChoiceDescription[3];

            var isUserAdministrator = IsCurrentUserAdministrator();
            if (isUserAdministrator)
            {
                userChoices = new ChoiceDescription[4];
                userChoices[(int)PromptAction.All] = new ChoiceDescription(
                    Strings.Common_SharedCertificateHelper_PromptForInvalidCertificate_AcceptForAllUsers,
                    Strings.Common_SharedCertificateHelper_PromptForInvalidCertificate_AcceptForAllUsers_Help);
            }

            // Each choice is stored at its enum value rather than in sequence. That keeps the
            // index returned by PromptForChoice equal to the PromptAction the user picked.
            userChoices[(int)PromptAction.Deny] = new ChoiceDescription(
                Strings.Common_SharedCertificateHelper_PromptForInvalidCertificate_Deny,
                Strings.Common_SharedCertificateHelper_PromptForInvalidCertificate_Deny_Help);

            userChoices[(int)PromptAction.Once] = new ChoiceDescription(
                Strings.Common_SharedCertificateHelper_PromptForInvalidCertificate_AcceptOnce,
                Strings.Common_SharedCertificateHelper_PromptForInvalidCertificate_AcceptOnce_Help);

            userChoices[(int)PromptAction.Always] = new ChoiceDescription(
                Strings.Common_SharedCertificateHelper_PromptForInvalidCertificate_AcceptPermanently,
                Strings.Common_SharedCertificateHelper_PromptForInvalidCertificate_AcceptPermanently_Help);

            return userChoices;
        }

        private static bool IsCurrentUserAdministrator()
        {
            var isAdministrator = false;

            // WindowsPrincipal exists only on Windows; elsewhere root is the administrator.
            if (!OperatingSystem.IsWindows())
            {
                // Outside Windows the privilege check is Environment.IsPrivilegedProcess, which is
                // true when the process runs elevated, such as root.
                return Environment.IsPrivilegedProcess;
            }

            var currentDomain = Thread.GetDomain();
            // This makes the domain supply a WindowsPrincipal for threads without an explicitly
            // set principal, which the cast on the next line relies on.
            currentDomain.SetPrincipalPolicy(PrincipalPolicy.WindowsPrincipal);
            var currentPrincipal = (WindowsPrincipal)Thread.CurrentPrincipal;
            // Membership in the built-in Administrators role is the only test used on Windows to
            // offer the all-users choice.
            isAdministrator = currentPrincipal.IsInRole(WindowsBuiltInRole.Administrator);

            return isAdministrator;
        }

        #endregion
    }
}
