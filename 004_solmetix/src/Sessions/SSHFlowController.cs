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

        public SSHFlowController(SSHSessionCtrl sessionCtrl, SessionDataModel sessionDataModel, ISSHFlowControllListener listener)
        {
            _sessionCtrl = sessionCtrl;
            _sessionDataModel = sessionDataModel;
            _listener = listener;
        }

        public void HandleOSCRequest(FTCJsonInfo info)
        {
            if (_sessionCtrl == null || info.Mode == null)
            {
                CLogger.LOG_ERR(ModuleName, " not ssh session or no mode");
                return;
            }

            _sessionCtrl.ProtocolWrapper = new SSHProtocolWrapper();
            _sessionCtrl.ProtocolWrapper.SetOscMode((SSHDef.OscMode)info.Mode);
            _sessionCtrl.ProtocolWrapper.SetUsers(info.DestinationCollection);

            if (_listener != null && _listener.RequestOSCredential(info.Code ?? 0, info.Message, out OSCredential osc) && osc != null)
            {
                _sessionCtrl.ProtocolWrapper.OSC = osc;
                _sessionCtrl.DoLoginRequest(_sessionCtrl.ProtocolWrapper.PackAuthJson(0, 0));
            }
        }
    }
}
