using System.Text;
using System.Text.Json.Nodes;
using solmetix.Common;
using solmetix.Log;
using solmetix.Iris;

namespace solmetix.Sessions
{
    /// <summary>
    /// The session of an SSH (or PowerShell) terminal: a multi-session of the streamer whose terminal
    /// traffic goes over the FTC channel as JSON requests ("sshOSCVerify", "sshHostVerify", input,
    /// size), answered by "sshOSC", "sshNotify", "sshHostVerify" and "sshOutput".
    /// </summary>
    public class SSHSessionCtrl : SessionCtrl
    {
        public SSHProtocolWrapper ProtocolWrapper { get; set; }

        public SSHSessionCtrl(string key, SessionEnvData envData, ISessionCtrlListener listener) : base(key, envData, listener)
        {
        }

        protected override (MSG_TYPE auth_type, MSG_TYPE ack_type, string authInfo) GetMultiSessionAuthInfo()
        {
            var info = base.GetMultiSessionAuthInfo();
            if (_envData.MultiSessionType == MultiSessionType.SSH)
                return (MSG_TYPE.MSG_TYPE_SSH_AUTH, MSG_TYPE.MSG_TYPE_SSH_AUTH_ACK, info.authInfo);
            return info;
        }

        /// <summary>
        /// Sends the login the protocol wrapper packed (PackAuthJson).
        /// </summary>
        public ERROR_RESULT DoLoginRequest(string json)
        {
            return SendFTCChannelCmd(json);
        }

        /// <summary>
        /// The user's answer to the host key the streamer showed (sshHostVerify).
        /// </summary>
        public ERROR_RESULT SendApproval(bool approve)
        {
            JsonObject root = new JsonObject
            {
                ["request"] = "sshHostVerify",
                ["approve"] = approve ? 1 : 0,
            };
            return SendFTCChannelCmd(root.ToJsonString());
        }

        /// <summary>
        /// Keys typed in the terminal, as the bytes the pty reads.
        /// </summary>
        public ERROR_RESULT SendInput(byte[] input)
        {
            if (input == null || input.Length == 0)
                return ERROR_RESULT.ERROR_SUCCESS;
            JsonObject root = new JsonObject { ["request"] = "sshInput" };
            return SendFTCChannelCmd(root.ToJsonString(), input);
        }

        /// <summary>
        /// The terminal's size in characters, so the remote pty wraps lines where the window does.
        /// </summary>
        public ERROR_RESULT SendResize(short col, short row)
        {
            JsonObject root = new JsonObject
            {
                ["request"] = "sshResize",
                ["col"] = col,
                ["row"] = row,
            };
            return SendFTCChannelCmd(root.ToJsonString());
        }

        /// <summary>
        /// Types the text of the local clipboard into the terminal.
        /// </summary>
        public ERROR_RESULT SendClipboardAsKeystroke()
        {
            string text = null;
            System.Windows.Application.Current?.Dispatcher.Invoke(() =>
            {
                if (System.Windows.Clipboard.ContainsText())
                    text = System.Windows.Clipboard.GetText();
            });
            if (string.IsNullOrEmpty(text))
            {
                CLogger.LOG_DEBUG(ModuleName, "no text to paste");
                return ERROR_RESULT.ERROR_SUCCESS;
            }
            return SendInput(Encoding.UTF8.GetBytes(text));
        }
    }
}
