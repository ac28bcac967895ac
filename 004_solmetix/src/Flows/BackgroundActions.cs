/*
 * Runs one background action chosen by the hosting app's command, then closes the task's socket
 * and shuts the app down. Run first brings up the base socket and logger, then this task's IPC
 * handler, and then branches once on the command: it runs the diagnostic tool, or hands a shortcut
 * or a direct server launch to RequestProxyLaunch with an option bag. The IPC callbacks reply to
 * blocking requests with a fixed payload and pass report-pack events on to the handler.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Threading.Tasks;
using common.IPC;
using solmetix.Communication;
using solmetix.Iris;
using solmetix.Log;
using solmetix.Utilities;

namespace solmetix.Flows
{
    public class BackgroundActions : BgTask, IPCListener
    {
        #region Internal parameters
        /// <summary>
        /// Created in the constructor with this object as its listener, so incoming IPC events
        /// reach RecvBlockIPC and RecvNonBlockIPC; it is also used to send the diagnostic request
        /// to the main role.
        /// </summary>
        private IPCHandler _ipcHandler;

        #endregion

        public BackgroundActions(App app=null):base(app)
        {
            _ipcHandler = new IPCHandler(IPC_ROLE.SRC_SESSION, this);
        }
        public override string ModuleName => "BgActions";

        public override async Task Run()
        {
            // The base run must finish first: it binds or connects the socket and starts the
            // logger before any action is logged or sent.
            await base.Run();
            _ipcHandler.Run();
            CLogger.LOG_INFO(ModuleName, "Started");
            IsRunning = true;
            switch (CurrentApp.ActionCommand)
            {
                case BgActionCmd.RunDiagTool:
                    // A diagnostic run needs a server key; with none, nothing is sent and the task
                    // still goes on to shut down below.
                    if (string.IsNullOrEmpty(CurrentApp.SrvUUID))
                    {
                        CLogger.LOG_ERR(ModuleName, " Failed to run diag tool, no srs uuid");
                    }
                    else
                    {
                        CLogger.LOG_INFO(ModuleName, "[{0}] start running diag tool", CurrentApp.SrvUUID);
                        RunDiagnosticTool(CurrentApp.SrvUUID);
                    }
                    break;
                case BgActionCmd.ExecShortcut:
                    var opts1 = new Dictionary<string, object>
                    {
                        { "exec_cmd_type", 1 }
                    };
                    RequestProxyLaunch(CurrentApp.ShortcutToken, CurrentApp.ShortcutSessionType, opts1);
                    // Only the token's length is logged, never the token itself; a null token logs
                    // as 0.
                    CLogger.LOG_INFO(ModuleName, "Transfer shortcut to home. Token length:{0},type:{1}", CurrentApp.ShortcutToken?.Length ?? 0, (int)CurrentApp.ShortcutSessionType);
                    break;
                case BgActionCmd.ExecDirect:
                    var type = SessionTypeDefs.Remote;
                    var opts2 = new Dictionary<string, object>
                    {
                        { "exec_cmd_type", 0 }
                    };
                    
                    // Only these four keys are copied into the options and others are logged and
                    // dropped. Assigning through the indexer means a later pair with the same key
                    // replaces an earlier one.
                    foreach (var pair in CurrentApp.ActionCommandParameters)
                    {
                        switch (pair.Key)
                        {
                            case "account":
                            case "category":
                            case "sos_admin":
                            case "init_retry":
                                opts2[pair.Key] = pair.Value;
                                break;
                            default:
                                CLogger.LOG_ERR(ModuleName, "Unknown param:{0} in action command", pair.Key);
                                break;
                        }
                    }
                    // Direct execution always uses the remote session type and marks the request
                    // with exec_cmd_type 0, where a shortcut uses 1.
                    RequestProxyLaunch(CurrentApp.SrvUUID, type, opts2);
                    CLogger.LOG_INFO(ModuleName, "Execute directly:{0},type:{1}", CurrentApp.SrvUUID, (int)type);
                    break;
                default:
                    CLogger.LOG_ERR(ModuleName, " unknown bg cmd:{0}", CurrentApp.ActionCommand);
                    break;
            }
            CLogger.LOG_INFO(ModuleName, "Finished");
            IsRunning = false;
            // Teardown runs after every branch, including the unknown-command branch, so the
            // process exits once its single action has been dispatched.
            InternalSocket?.Close(0);
            CurrentApp?.Shutdown();
        }

        public byte[] RecvBlockIPC(IPCHeader header, byte[] recvData)
        {
            // Each blocking request gets the same fixed UTF-8 reply, whatever its event; recvData
            // is not read.
            switch ((IPC_OBJ_EVENT)header.dwObjectEvent)
            {
                default:
                    string response = "Hello world";
                    return Encoding.UTF8.GetBytes(response);
            }
        }

        public void RecvNonBlockIPC(IPCHeader header, byte[] recvData)
        {
            var bHandled = false;
            CLogger.LOG_DEBUG(ModuleName, "[IPC] evt:{0} from {1}", header.dwObjectEvent, header.dwSender);
            // Only report-pack events are acted on; any other event is logged at debug level and
            // ignored.
            switch ((IPC_OBJ_EVENT)header.dwObjectEvent)
            {
                case IPC_OBJ_EVENT.DATA_OBJECT_EVENT_REPORT_PACK_FOUND:
                    _ = _ipcHandler.RecvPackData(header, recvData, out bHandled) & bHandled;
                    break;
                default:
                    break;
            }
        }
        

        private void RunDiagnosticTool(string serverKey)
        {
            CLogger.LOG_INFO(ModuleName, "{0}: run diag", _sessionDataModel.DumpLogPrefix);
            // In background mode the key is stored in the session settings and the diagnostic runs
            // through this task; otherwise its UTF-8 bytes go to the main role over IPC.
            if (_sessionDataModel.Preference.IsV3InBackgroundMode)
            {
                _sessionDataModel.BaseSetting.SrsUUID = serverKey;
                RequestRunDiagnostic();
            }
            else
            {
                var encr = Encoding.UTF8.GetBytes(serverKey);
                _ipcHandler.Send(IPC_ROLE.SRC_MAIN, IPC_OBJ_EVENT.RUN_DIAGNOSTIC_TOOL, 0, 0, encr, null);
            }
        }
    }
}
