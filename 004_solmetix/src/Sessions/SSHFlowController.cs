using solmetix.JalbeLio;
using solmetix.Log;
using solmetix.ViewModel;

namespace solmetix.Sessions
{
    /// <summary>
    /// Login of an SFTP session (FileTransferTask on an SSH backend): on the streamer's "sshOSC"
    /// request it sets up the protocol wrapper, has its listener ask the user for the OS credential
    /// and sends the login. Builds with the ViewModel folder (SessionDataModel).
    /// </summary>
    public class SSHFlowController : ILogSource
    {
        private readonly SSHSessionCtrl _sessionCtrl;
        private readonly SessionDataModel _sessionDataModel;
        private readonly ISSHFlowControllListener _listener;

        public string ModuleName => "SSHFlow";

        // the last login failure the streamer notified, shown with the next credential prompt
        public int ErrorCode { get; set; }
        public string ErrorMsg { get; set; } = "";
        public bool HasLoggedIn { get; set; }

        public SSHFlowController(SSHSessionCtrl sessionCtrl, SessionDataModel sessionDataModel, ISSHFlowControllListener listener)
        {
            _sessionCtrl = sessionCtrl;
            _sessionDataModel = sessionDataModel;
            _listener = listener;
        }

        /// <summary>
        /// With info, a new "sshOSC" request sets up the wrapper; without, the last one is asked
        /// again (after a failed login).
        /// </summary>
        public void HandleOSCRequest(FTCJsonInfo info)
        {
            if (_sessionCtrl == null)
            {
                CLogger.LOG_ERR(ModuleName, " not ssh session");
                return;
            }

            if (info != null)
            {
                if (info.Mode == null)
                    return;
                _sessionCtrl.ProtocolWrapper = new SSHProtocolWrapper();
                _sessionCtrl.ProtocolWrapper.SetOscMode((SSHDef.OscMode)info.Mode);
                _sessionCtrl.ProtocolWrapper.SetUsers(info.DestinationCollection);
            }
            if (_sessionCtrl.ProtocolWrapper == null)
                return;

            // the listener answers true for a cancel, false with the logon the user gave
            if (_listener != null && !_listener.RequestOSCredential(ErrorCode, ErrorMsg, out OSCredential osc) && osc != null)
            {
                _sessionCtrl.ProtocolWrapper.OSC = osc;
                _sessionCtrl.DoLoginRequest(_sessionCtrl.ProtocolWrapper.PackAuthJson(0, 0));
            }
        }
    }
}
