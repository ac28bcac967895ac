/*
 * Provides the shared connection machinery for a remote-operation client that runs on its own
 * thread. A derived class supplies the thread loop, socket creation, session lookup and handshake
 * contents, while this base owns the socket fields and tears them down. Connection settings live
 * in _connectInfo, which SetConnectionInfo replaces and SendRequestNewSession lets the listener
 * rewrite by reference. The expected order is session info, then socket creation, then
 * AuthHandshake, then the TLV feature start. _socketLock guards the socket fields during teardown,
 * and _socketStreamReady stays false until a derived class sets it after those steps succeed.
 */
using solmetix.Common;
using solmetix.Iris;
using solmetix.Log;
using solmetix.Sessions;
using solmetix.JalbeLio;
using solmetix.Utilities;
using System;
using static solmetix.JalbeLio.JalbeLioMgr;

namespace solmetix.SRRemoteOP
{
    public abstract class SRRemoteOPBase : BaseThread, IDisposable, ILogSource
    {
        /// <summary>
        /// Seconds a derived reconnect loop waits between attempts after the first connection.
        /// </summary>
        public const int OP_RECONNECT_INTERVAL_SEC = 10;

        protected IRemoteOPListener arw = null;         // associated object
        protected string _serverName;
        protected string _serverUUID;
        protected string _sessionID;
        protected string _sessionKey;
        /// <summary>
        /// Set to 1 by Dispose; a derived class passes it by reference into the TCP connect call.
        /// </summary>
        protected uint _stop = 0;

        protected ConnectInfo _connectInfo = new ConnectInfo();
        protected readonly object _socketLock = new object();
        protected JalbeLioMgr _socketTCP = null;
        protected JalbeLioMgr _socketUDP = null;
        /// <summary>
        /// Whichever of the TCP or UDP managers a derived class picks as the live channel;
        /// AuthHandshake and IsAlive go through it.
        /// </summary>
        protected JalbeLioMgr _socket = null;
        protected SessionPing _ping = new SessionPing();

        protected bool _socketStreamReady = false;
        protected bool _autoReconnect = false;
        /// <summary>
        /// Lets a derived loop connect at once on its first pass and apply the reconnect delay only
        /// afterwards.
        /// </summary>
        protected bool _firstConnection = true;

        public virtual string ModuleName => "RemoteOPBase";

        /// <summary>
        /// Sockets are torn down before the thread is told to stop, and Join is then given 2000 ms.
        /// </summary>
        public void Dispose()
        {
            DestroySocketMgr();
            _stop = 1;
            Stop();
            Join(2000);
        }

        /// <summary>
        /// autoReconnect is set before Start so the thread sees it from its first pass.
        /// </summary>
        public void StartConnect(bool autoReconnect)
        {
            _autoReconnect = autoReconnect;
            Start();
        }

        public void StopConnect()
        {
            Dispose();
        }

        public void SetConnectionInfo(ConnectInfo connectInfo)
        {
            _connectInfo = connectInfo;
        }

        public bool IsSocketStreamReady()
        {
            return _socketStreamReady;
        }
        /// <summary>
        /// Both managers are stopped and closed before either is disposed, and clearing _socket
        /// makes IsAlive report false. A second call finds the fields null and skips them.
        /// </summary>
        protected void DestroySocketMgr()
        {
            lock (_socketLock)
            {
                if (_socketTCP != null)
                {
                    _socketTCP.Stop();
                    _socketTCP.Close();
                }
                if (_socketUDP != null)
                {
                    _socketUDP.Stop();
                    _socketUDP.Close();
                }
            }
            lock (_socketLock)
            {
                _socket = null;
                if (_socketTCP != null)
                {
                    _socketTCP.Dispose();
                    _socketTCP = null;
                }
                if (_socketUDP != null)
                {
                    _socketUDP.Dispose();
                    _socketUDP = null;
                }
            }
            _socketStreamReady = false;
        }

        /// <summary>
        /// LAN_IP and LAN_SSL connections skip the session-info request.
        /// </summary>
        protected bool IsByPassByLanConnection()
        {
            return SRS_CONNECT_TYPE.LAN_IP == _connectInfo.ConnectionType ||
                         SRS_CONNECT_TYPE.LAN_SSL == _connectInfo.ConnectionType;
        }

        /// <summary>
        /// Asks the listener for fresh session data, which may rewrite _connectInfo in place
        /// through the ref parameter. With no listener the call fails with
        /// ERROR_SESSION_EMPTY_OBJECT.
        /// </summary>
        protected ERROR_RESULT SendRequestNewSession(String type)
        {
            if (arw != null)
                return arw.OnRequestNewSessionInfo(ref _connectInfo, type);
            else
                return ERROR_RESULT.ERROR_SESSION_EMPTY_OBJECT;
        }

        /// <summary>
        /// Sends the packed auth request over _socket and takes the reply from
        /// SendHandshakeMessage. Success needs a full serialization, a successful send, a non-empty
        /// reply and an accept field of 0; any other accept value gives ERROR_AUTH_NOT_ACCEPT.
        /// </summary>
        protected ERROR_RESULT AuthHandshake()
        {
            if (_socket == null)
            {
                return ERROR_RESULT.ERROR_SOCKET_INVALID_OBJECT;
            }

            ERROR_RESULT res = ERROR_RESULT.ERROR_SUCCESS;

            COMMAND_AUTH msg;
            if (!PackHandshakeAuthInfo(out msg) || msg == null)
            {
                res = ERROR_RESULT.ERROR_SESSION_SOCKET_SEND_DATA_FAILED;
                CLogger.LOG_ERR(ModuleName, "[" + _sessionID + "] remoteop pack handshake failed!");
            }
            else
            {
                byte[] data = new byte[msg.Length];
                Array.Clear(data, 0, (Int32)msg.Length);

                // A short read means the message could not fill its declared Length, so nothing is
                // sent.
                Int32 dataLength = msg.Read(data, 0, data.Length);
                if (dataLength < data.Length)
                {
                    CLogger.LOG_ERR(ModuleName, "Auth handshake, invalid data length({0}/{1})", dataLength, data.Length);
                    res = ERROR_RESULT.ERROR_COMMON_INVALID_PARAMETERS;
                }
                else
                {
                    var (err, authAck) = _socket.SendHandshakeMessage(data);
                    res = err;
                    if (ERROR_RESULT.ERROR_SUCCESS != res)
                    {
                        CLogger.LOG_ERR(ModuleName, $"Failed to handle handshake message - err:{res}");
                    }
                    else if (authAck == null || authAck.Length == 0)
                    {
                        CLogger.LOG_ERR(ModuleName, "Invalid response data for handsake message.");
                        res = ERROR_RESULT.ERROR_AUTH_INVALID_INFO;
                    }
                    else
                    {
                        COMMAND_AUTH_ACK authResult = new COMMAND_AUTH_ACK();
                        // The reply bytes are parsed into the ack structure before accept is
                        // checked.
                        authResult.Write(authAck, 0, authAck.Length);
                        if (authResult.accept == 0)
                        {
                            CLogger.LOG_INFO(ModuleName, "  auth accepted.");
                            res = ERROR_RESULT.ERROR_SUCCESS;
                        }
                        else
                        {
                            CLogger.LOG_ERR(ModuleName, "  auth not accepted.");
                            res = ERROR_RESULT.ERROR_AUTH_NOT_ACCEPT;
                        }
                    }
                }
            }
            return res;
        }

        /// <summary>
        /// Always returns true; the type comes from GetHandshakeAuthType(false) and the JSON body
        /// from the derived class.
        /// </summary>
        protected bool PackHandshakeAuthInfo(out COMMAND_AUTH msg)
        {
            msg = null;

            // create JSON information stream
            msg = new COMMAND_AUTH();
            msg.type = (ushort)GetHandshakeAuthType(false);
            msg.size = 1556;
            msg.JSON = GetFeatureJsonAuthInfo();

            return true;
        }

        /// <summary>
        /// Taken under _socketLock so the check does not interleave with DestroySocketMgr clearing
        /// _socket.
        /// </summary>
        public bool IsAlive()
        {
            lock (_socketLock)
            {
                return _socket != null && _socket.Connected;
            }
        }

        protected abstract override void Run();     // run thread
        protected abstract ERROR_RESULT CreateSocketMgr();
        protected abstract ERROR_RESULT RequestNewSessionInfo();
        protected abstract int GetHandshakeAuthType(bool ack);
        protected abstract string GetFeatureJsonAuthInfo();
        protected abstract ERROR_RESULT StartTlvFeature();
        public abstract ERROR_RESULT SendData(byte[] data);
        protected abstract void OnJalbeLioConnTlvRecv();
    }
}
