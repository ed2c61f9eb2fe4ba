namespace EvteTo.VimAutomation.ViCore.Cmdlets.Commands.Framework
{
    using System;
    using System.Management.Automation;
    using System.Security;

    using EvteTo.VimAutomation.ViCore.Cmdlets.Resources;
    using EvteTo.VimAutomation.ViCore.Interop.V1;
    using EvteTo.VimAutomation.ViCore.Interop.V1.VM.Guest;

    using EvteTo.VimAutomation.Sdk.Util10Ps.BaseCmdlet;
    using EvteTo.VimAutomation.ViCore.Util10Ps;
    using EvteTo.VimAutomation.ViCore.Util10Ps.BaseCmdlet;

    /// <summary>
    /// Base for the guest network commands: gathers host and guest sign-in into one login info
    /// object and reports the commands as obsolete.
    /// </summary>
    public abstract class VmGuestNetworkBaseCmdlet : EvteTo.VimAutomation.ViCore.Util10Ps.BaseCmdlet.BaseCmdlet
    {
        protected PSCredential _guestCredential;
        protected PSCredential _hostCredential;
        /// <summary>
        /// Every user, password and wait parameter reads and writes through this object, so it must
        /// exist before PowerShell binds any parameter.
        /// </summary>
        protected VixLoginInfoInterop _vixLoginInfo;

       /// <summary>
       /// <para type="description">
       /// Specifies the amount of time to allow EvteTo Tools to start up.
       /// </para>
       /// </summary>
       [Parameter]
       public int ToolsWaitSecs
       {
          get
          {
             return _vixLoginInfo.ToolsWaitSecs;
          }

          set
          {
             _vixLoginInfo.ToolsWaitSecs = value;
          }
       }

        /// <summary>
        /// <para type="description">
        /// Specifies the password to use to complete your guest operation.
        /// </para>
        /// </summary>
        /// <remarks>

        /// <para>
        /// Results when not specified:
        /// PowerCLI prompts the user for this parameter.
        /// </para>
        /// 
        /// <para>
        /// Results when value is specified:
        /// Uses the specified credential.
        /// </para>
        /// </remarks>
        [Parameter]
        [SecureStringArgumentTransformation]
        public SecureString GuestPassword
        {
           get
           {
              return _vixLoginInfo.GuestPassword;
           }

           set
           {
              _vixLoginInfo.GuestPassword = value;
           }
        }

        /// <summary>
        /// <para type="description">
        /// The user name to use in the guest for completing the guest operation.
        /// </para>
        /// </summary>
        [Parameter]
        public string GuestUser
        {
           get
           {
              return _vixLoginInfo.GuestUser;
           }

           set
           {
              _vixLoginInfo.GuestUser = value;
           }
        }

        /// <summary>
         /// <para type="description">
         /// Specifies a System.Management.Automation.PSCredential type object contaning the guest authentication data.
         /// Runing the Get-Credential cmdlet let's you store an encrypted guest credential during a session 
         /// (where the cmdlet was called) in a variable.
         /// </para>
         /// </summary>
         [Parameter]
        public PSCredential GuestCredential
        {
            get
            {
                return _guestCredential;
            }

            set
            {
                _guestCredential = value;
            }
        }

        /// <summary>
        /// <para type="description">
        /// Specifies the password required to connect to the host.
        /// </para>
        /// </summary>
        /// <remarks>
        /// <para>
        /// Results when not specified:
        /// VIServer decides where the guest OS resides if this parameter is not specified.
        /// </para>
        /// 
        /// <para>
        /// Results when value is specified:
        /// Specifies host that the guest OS resides on.
        /// </para>
        /// </remarks>
        [Parameter]
        [SecureStringArgumentTransformation]
        public SecureString HostPassword
        {
           get
           {
              return _vixLoginInfo.HostPassword;
           }

           set
           {
              _vixLoginInfo.HostPassword = value;
           }
        }

       /// <summary>
        /// <para type="description">
        /// Name of the user to use for connecting the host specified as -Host or -VIServer.
        /// </para>
        /// </summary>
        [Parameter]
        public string HostUser
        {
           get
           {
              return _vixLoginInfo.HostUser;
           }

           set
           {
              _vixLoginInfo.HostUser = value;
           }
        }

        /// <summary>
        /// <para type="description">
        /// <para>Specifies a System.Management.Automation.PSCredential type object contaning the 
        /// connection authentication data. Runing the Get-Credential cmdlet 
        /// let's you store an encrypted guest credential during a session 
        /// (where the cmdlet was called) in a variable.
        /// </para>
        /// </para>
        /// </summary>
        [Parameter]
        public PSCredential HostCredential
        {
            get
            {
                return _hostCredential;
            }

            set
            {
                _hostCredential = value;
            }
        }
        /// <summary>
        /// The login info is created in the constructor because the parameter setters dereference
        /// it during binding; tools wait defaults to 20 seconds.
        /// </summary>
        public VmGuestNetworkBaseCmdlet()
        {
           _vixLoginInfo = new VixLoginInfoInterop();
           _vixLoginInfo.ToolsWaitSecs = 20;
        }

        protected override Type[] AffectedObjectTypes
        {
            get
            {
                return null;
            }
        }

        /// <summary>
        /// Host sign-in is checked only when a credential or user name was given; otherwise the
        /// host is left unset and the server decides which host to use.
        /// </summary>
        protected override void TryValidateParameterList_OnBeginProcessing()
        {
            string hostUser = _vixLoginInfo.HostUser;
            SecureString hostPassword = _vixLoginInfo.HostPassword;
            if (_hostCredential != null || hostUser != null)
            {
                // Validation may prompt through the host UI and replace the user and password, so
                // the results are written back to the login info.
                SharedParameterHelper.TryValidateCredential(_hostCredential, ref hostUser, ref hostPassword, "host", true, Host.UI);
                _vixLoginInfo.HostUser = hostUser;
                _vixLoginInfo.HostPassword = hostPassword;
            }

            string guestUser = _vixLoginInfo.GuestUser;
            SecureString guestPassword = _vixLoginInfo.GuestPassword;
            // Guest credential values are merged into the user and password here; full guest
            // validation needs a connection and is done per client in
            // TryValidateParameterListForClient.
            SharedParameterHelper.MergeCredential(_guestCredential, ref guestUser, ref guestPassword, "guest");
            _vixLoginInfo.GuestUser = guestUser;
            _vixLoginInfo.GuestPassword = guestPassword;
        }

        /// <summary>
        /// Derived commands call this with each connection, since checking guest credentials needs
        /// the client and may prompt for missing values.
        /// </summary>
        protected void TryValidateParameterListForClient(VIAutomation client)
        {
            string guestUser = _vixLoginInfo.GuestUser;
            SecureString guestPassword = _vixLoginInfo.GuestPassword;
            SharedParameterHelper.TryValidateGuestCredentials(client, null, ref guestUser, ref guestPassword, Host.UI);
            _vixLoginInfo.GuestUser = guestUser;
            _vixLoginInfo.GuestPassword = guestPassword;
        }

        protected override void BeginProcessingErrorHandled()
        {
            // The obsolete warning is registered before the base begin processing runs, so it is
            // shown once per invocation and names the command that was called.
            RegisterObsoleteWarning(string.Format(Strings.Core_VMGuestNetworkCmdlets_Obsolete, MyInvocation.MyCommand.Name), false);
            base.BeginProcessingErrorHandled();
        }
    }
}
