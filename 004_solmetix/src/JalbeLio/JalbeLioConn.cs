using System;
using System.Runtime.InteropServices;

namespace solmetix.JalbeLio
{
    /// <summary>
    /// One transport connection of JalbeLioCtrl.dll: TCP-like (LAN, relay, websocket) or QUIC.
    /// The blocking calls take a ref stop flag that the module polls, so another thread ends a
    /// wait by setting it to non-zero. Without the module every call returns ERROR_DLL.
    /// </summary>
    public class JalbeLioConn : JalbeLioBase
    {
        #region dll callback API

        static private void HandleLog(LOG_LEVEL level, IntPtr msg, IntPtr param)
        {
            JalbeLioConn o = GCHandle.FromIntPtr(param).Target as JalbeLioConn;
            o?.DumpLog(level, Marshal.PtrToStringAnsi(msg));
        }

        static private void HandleConnected(CONN_TYPE type, IntPtr param)
        {
            JalbeLioConn o = GCHandle.FromIntPtr(param).Target as JalbeLioConn;
            o?._cbConnected?.Invoke(o, type);
        }

        static private void HandleDisconnected(REASON reason, int statusCode, IntPtr param)
        {
            JalbeLioConn o = GCHandle.FromIntPtr(param).Target as JalbeLioConn;
            o?._cbDisconnected?.Invoke(o, reason, statusCode);
        }

        /// <summary>
        /// The payload is copied into a managed array before the receiver runs.
        /// </summary>
        static private void HandleTlvData(IntPtr header, IntPtr payload, uint len, IntPtr param)
        {
            JalbeLioConn o = GCHandle.FromIntPtr(param).Target as JalbeLioConn;
            if (o != null && o._cbTlvReceiver != null)
            {
                TlvHeader tlvHeader = Marshal.PtrToStructure<TlvHeader>(header);
                byte[] data = new byte[len];
                if (len > 0)
                {
                    Marshal.Copy(payload, data, 0, (int)len);
                }
                o._cbTlvReceiver(o, tlvHeader, data);
            }
        }

        #endregion dll callback API

        private IntPtr _conn = IntPtr.Zero; // connection object of the module

        private Action<JalbeLioConn, LOG_LEVEL, string> _cbLog;
        private Action<JalbeLioConn, CONN_TYPE> _cbConnected;
        private Action<JalbeLioConn, REASON, int> _cbDisconnected;
        private Action<JalbeLioConn, TlvHeader, byte[]> _cbTlvReceiver;

        // kept in fields so they live as long as the native module may call them
        private DllDelegate.CallbackLog _cbLogInstance = new DllDelegate.CallbackLog(HandleLog);
        private DllDelegate.CallbackConnected _cbConnectedInstance = new DllDelegate.CallbackConnected(HandleConnected);
        private DllDelegate.CallbackDisconnected _cbDisconnectedInstance = new DllDelegate.CallbackDisconnected(HandleDisconnected);
        private DllDelegate.CallbackTlvData _cbTlvDataInstance = new DllDelegate.CallbackTlvData(HandleTlvData);

        public JalbeLioConn(string name,
                            Action<JalbeLioConn, LOG_LEVEL, string> cbLog,
                            Action<JalbeLioConn, CONN_TYPE> cbConnected,
                            Action<JalbeLioConn, REASON, int> cbDisconnected)
            : base(true, name)
        {
            _cbLog = cbLog;
            _cbConnected = cbConnected;
            _cbDisconnected = cbDisconnected;

            LoadModule();
            if (IsModuleValid())
            {
                IntPtr namePtr = Marshal.StringToHGlobalAnsi(name);
                ((DllDelegate.ConnCreate)Marshal.GetDelegateForFunctionPointer(_interface.ConnCreate, typeof(DllDelegate.ConnCreate)))
                    .Invoke(ref _conn, namePtr, _cbLogInstance, _cbConnectedInstance, _cbDisconnectedInstance, (IntPtr)_callbackParam);
                Marshal.FreeHGlobal(namePtr);
            }
        }

        protected override void DumpLog(LOG_LEVEL level, string msg)
        {
            if (_cbLog != null)
            {
                _cbLog.Invoke(this, level, msg);
            }
            else
            {
                base.DumpLog(level, msg);
            }
        }

        private bool IsConnValid()
        {
            return IsModuleValid() && _conn != IntPtr.Zero;
        }

        /// <summary>
        /// Closes the connection; the object can't be used afterwards.
        /// </summary>
        public void Close()
        {
            if (_mutex.WaitOne(TIMEOUT_WAIT_MUTEX))
            {
                if (_conn != IntPtr.Zero && _interface != null && _interface.ConnRelease != IntPtr.Zero)
                {
                    ((DllDelegate.ConnRelease)Marshal.GetDelegateForFunctionPointer(_interface.ConnRelease, typeof(DllDelegate.ConnRelease))).Invoke(_conn);
                    _conn = IntPtr.Zero;
                }
                _mutex.ReleaseMutex();
            }
        }

        public override void Dispose()
        {
            Close();
            base.Dispose();
        }

        #region connection

        /// <summary>
        /// The environment given here also becomes JalbeLioBase.EnvParam, the one later
        /// connections of this process use.
        /// </summary>
        public RESULT Init(EnvParam param)
        {
            EnvParam = param;
            if (!IsConnValid()) { return RESULT.ERROR_DLL; }

            IntPtr paramPtr = param.GenGlobalPtr();
            RESULT ret = ((DllDelegate.ConnInit)Marshal.GetDelegateForFunctionPointer(_interface.ConnInit, typeof(DllDelegate.ConnInit))).Invoke(_conn, paramPtr);
            Marshal.FreeHGlobal(paramPtr);
            return ret;
        }

        public RESULT TcpConnect(TcpConnParam param, ref uint stop)
        {
            if (!IsConnValid()) { return RESULT.ERROR_DLL; }

            IntPtr paramPtr = param.GenGlobalPtr();
            RESULT ret = ((DllDelegate.ConnTcpConnect)Marshal.GetDelegateForFunctionPointer(_interface.ConnTcpConnect, typeof(DllDelegate.ConnTcpConnect))).Invoke(_conn, paramPtr, ref stop);
            Marshal.DestroyStructure(paramPtr, typeof(TcpConnParam));
            Marshal.FreeHGlobal(paramPtr);
            return ret;
        }

        /// <summary>
        /// Starts the QUIC connection to the pairing server; the connected callback then reports
        /// UDP_SERVER, after which UdpConnectPeer goes on to the peer.
        /// </summary>
        public RESULT UdpConnectServer(UdpConnServerParam param)
        {
            if (!IsConnValid()) { return RESULT.ERROR_DLL; }

            IntPtr paramPtr = param.GenGlobalPtr();
            RESULT ret = ((DllDelegate.ConnUdpConnectServer)Marshal.GetDelegateForFunctionPointer(_interface.ConnUdpConnectServer, typeof(DllDelegate.ConnUdpConnectServer))).Invoke(_conn, paramPtr);
            Marshal.DestroyStructure(paramPtr, typeof(UdpConnServerParam));
            Marshal.FreeHGlobal(paramPtr);
            return ret;
        }

        public RESULT UdpConnectPeer(UdpConnPeerParam param)
        {
            if (!IsConnValid()) { return RESULT.ERROR_DLL; }

            IntPtr paramPtr = param.GenGlobalPtr();
            RESULT ret = ((DllDelegate.ConnUdpConnectPeer)Marshal.GetDelegateForFunctionPointer(_interface.ConnUdpConnectPeer, typeof(DllDelegate.ConnUdpConnectPeer))).Invoke(_conn, paramPtr);
            Marshal.DestroyStructure(paramPtr, typeof(UdpConnPeerParam));
            Marshal.FreeHGlobal(paramPtr);
            return ret;
        }

        public RESULT UdpGetQuicStatus(out QuicStatus status)
        {
            status = null;
            if (!IsConnValid()) { return RESULT.ERROR_DLL; }

            IntPtr statusPtr = Marshal.AllocHGlobal(Marshal.SizeOf(typeof(QuicStatus)));
            RESULT ret = ((DllDelegate.ConnUdpGetQuicStatus)Marshal.GetDelegateForFunctionPointer(_interface.ConnUdpGetQuicStatus, typeof(DllDelegate.ConnUdpGetQuicStatus))).Invoke(_conn, statusPtr);
            if (ret == RESULT.OK)
            {
                status = Marshal.PtrToStructure<QuicStatus>(statusPtr);
            }
            Marshal.FreeHGlobal(statusPtr);
            return ret;
        }

        public RESULT GetConnType(out CONN_TYPE type)
        {
            type = CONN_TYPE.UNKNOWN;
            if (!IsConnValid()) { return RESULT.ERROR_DLL; }

            return ((DllDelegate.ConnGetConnType)Marshal.GetDelegateForFunctionPointer(_interface.ConnGetConnType, typeof(DllDelegate.ConnGetConnType))).Invoke(_conn, out type);
        }

        #endregion connection

        #region raw stream

        public RESULT Send(byte[] data, ref uint stop)
        {
            if (!IsConnValid()) { return RESULT.ERROR_DLL; }

            IntPtr dataPtr = Marshal.AllocHGlobal(data.Length);
            Marshal.Copy(data, 0, dataPtr, data.Length);
            RESULT ret = ((DllDelegate.ConnSend)Marshal.GetDelegateForFunctionPointer(_interface.ConnSend, typeof(DllDelegate.ConnSend))).Invoke(_conn, dataPtr, (uint)data.Length, ref stop);
            Marshal.FreeHGlobal(dataPtr);
            return ret;
        }

        /// <summary>
        /// Fills the whole buffer.
        /// </summary>
        public RESULT Recv(byte[] buffer, ref uint stop)
        {
            return Recv(buffer, 0, (uint)buffer.Length, ref stop);
        }

        /// <summary>
        /// Receives exactly len bytes into buffer at offset.
        /// </summary>
        public RESULT Recv(byte[] buffer, uint offset, uint len, ref uint stop)
        {
            if (!IsConnValid()) { return RESULT.ERROR_DLL; }

            IntPtr bufPtr = Marshal.AllocHGlobal((int)len);
            RESULT ret = ((DllDelegate.ConnRecv)Marshal.GetDelegateForFunctionPointer(_interface.ConnRecv, typeof(DllDelegate.ConnRecv))).Invoke(_conn, bufPtr, len, ref stop);
            if (ret == RESULT.OK)
            {
                Marshal.Copy(bufPtr, buffer, (int)offset, (int)len);
            }
            Marshal.FreeHGlobal(bufPtr);
            return ret;
        }

        /// <summary>
        /// Reads the next bytes without taking them off the stream unless remove is set.
        /// </summary>
        public RESULT Peek(byte[] buffer, ref uint stop, bool remove)
        {
            if (!IsConnValid()) { return RESULT.ERROR_DLL; }

            IntPtr bufPtr = Marshal.AllocHGlobal(buffer.Length);
            RESULT ret = ((DllDelegate.ConnPeek)Marshal.GetDelegateForFunctionPointer(_interface.ConnPeek, typeof(DllDelegate.ConnPeek))).Invoke(_conn, bufPtr, (uint)buffer.Length, ref stop, remove);
            if (ret == RESULT.OK)
            {
                Marshal.Copy(bufPtr, buffer, 0, buffer.Length);
            }
            Marshal.FreeHGlobal(bufPtr);
            return ret;
        }

        #endregion raw stream

        #region tlv

        /// <summary>
        /// Opens a TLV channel. With cbReceiver the module pushes its data to the receiver set by
        /// StartTlvReceiver; otherwise it is read with RecvTlv. keepHeader keeps the TLV header in
        /// front of the received data.
        /// </summary>
        public RESULT AddTlv(TLV_TYPE type, uint bufferSize, bool keepHeader, bool cbReceiver)
        {
            if (!IsConnValid()) { return RESULT.ERROR_DLL; }

            return ((DllDelegate.ConnAddTlv)Marshal.GetDelegateForFunctionPointer(_interface.ConnAddTlv, typeof(DllDelegate.ConnAddTlv))).Invoke(_conn, type, bufferSize, keepHeader, cbReceiver);
        }

        public RESULT StartTlvReceiver(Action<JalbeLioConn, TlvHeader, byte[]> cbReceiver)
        {
            if (!IsConnValid()) { return RESULT.ERROR_DLL; }

            _cbTlvReceiver = cbReceiver;
            return ((DllDelegate.ConnStartTlvReceiver)Marshal.GetDelegateForFunctionPointer(_interface.ConnStartTlvReceiver, typeof(DllDelegate.ConnStartTlvReceiver))).Invoke(_conn, _cbTlvDataInstance, (IntPtr)_callbackParam);
        }

        public RESULT SendTlv(TLV_TYPE type, byte[] data, ref uint stop)
        {
            return SendTlv(type, data, ref stop, 0xFFFF);
        }

        /// <summary>
        /// tag goes to the module with the data; the plain form sends 0xFFFF.
        /// </summary>
        public RESULT SendTlv(TLV_TYPE type, byte[] data, ref uint stop, ushort tag)
        {
            if (!IsConnValid()) { return RESULT.ERROR_DLL; }

            IntPtr dataPtr = Marshal.AllocHGlobal(data.Length);
            Marshal.Copy(data, 0, dataPtr, data.Length);
            RESULT ret = ((DllDelegate.ConnSendTlv)Marshal.GetDelegateForFunctionPointer(_interface.ConnSendTlv, typeof(DllDelegate.ConnSendTlv))).Invoke(_conn, type, dataPtr, (uint)data.Length, ref stop, tag);
            Marshal.FreeHGlobal(dataPtr);
            return ret;
        }

        public RESULT RecvTlv(TLV_TYPE type, byte[] buffer, ref uint stop)
        {
            return RecvTlv(type, buffer, 0, (uint)buffer.Length, ref stop);
        }

        /// <summary>
        /// Receives exactly len bytes of the channel into buffer at offset.
        /// </summary>
        public RESULT RecvTlv(TLV_TYPE type, byte[] buffer, uint offset, uint len, ref uint stop)
        {
            if (!IsConnValid()) { return RESULT.ERROR_DLL; }

            IntPtr bufPtr = Marshal.AllocHGlobal((int)len);
            RESULT ret = ((DllDelegate.ConnRecvTlv)Marshal.GetDelegateForFunctionPointer(_interface.ConnRecvTlv, typeof(DllDelegate.ConnRecvTlv))).Invoke(_conn, type, bufPtr, len, ref stop);
            if (ret == RESULT.OK)
            {
                Marshal.Copy(bufPtr, buffer, (int)offset, (int)len);
            }
            Marshal.FreeHGlobal(bufPtr);
            return ret;
        }

        #endregion tlv
    }
}
