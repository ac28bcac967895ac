using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Text;
using System.Text.Json.Nodes;
using solmetix.Iris;
using solmetix.Log;
using solmetix.Sessions;

namespace solmetix.Communication
{
    /// <summary>
    /// The session's channel to the V3 client's USB redirection (port 3640, as ClipboardSocket):
    /// the same 5-byte TcpPacketHeader frames; commands go as JSON (type 2), device data behind an
    /// FTC header (type 5). The first frame (type 1) tells the V3 client which channel this is.
    /// </summary>
    public class RemoteUsbSocket : BidirectionalSocket, ILogSource
    {
        const byte PACKET_TYPE_HELLO = 1;
        const byte PACKET_TYPE_CMD = 2;
        const byte PACKET_TYPE_DATA = 5;

        private readonly TCP_CONN_TYPE _connType;
        private readonly List<IRemoteUsbSocketListener> _listeners = new List<IRemoteUsbSocketListener>();
        private readonly object _lockSending = new object();
        private bool _connected;

        public override string ModuleName { get { return "RemoteUsbSocket"; } }

        public RemoteUsbSocket(TCP_CONN_TYPE connType, RoleType role = RoleType.Client)
            : base(role)
        {
            _connType = connType;
        }

        /// <summary>
        /// A listener added once the receive thread has started hears OnV3RemoteUsbConnected here.
        /// </summary>
        public void AddListener(IRemoteUsbSocketListener listener)
        {
            bool connected = false;
            lock (_listeners)
            {
                if (listener != null && !_listeners.Contains(listener))
                {
                    _listeners.Add(listener);
                    connected = _connected;
                }
            }
            if (connected)
                listener.OnV3RemoteUsbConnected();
        }

        public override int Start(OnReceiveDelegate onReceive = null, int port = ClipboardSocket.NET_CLIPBOARD_PORT)
        {
            if (SelfSocketData.socket != null)
            {
                return -2;
            }
            int ret = base.Start(onReceive, port);
            if (SelfSocketData.socket != null)
            {
                TcpPacketHeader hello = new TcpPacketHeader { packetType = PACKET_TYPE_HELLO, connectionType = (uint)_connType };
                SendRaw(hello.ToBytes());
            }
            return ret;
        }

        public int SendJsonData(string json)
        {
            byte[] body = Encoding.UTF8.GetBytes(json ?? "");
            TcpPacketHeader header = new TcpPacketHeader { packetType = PACKET_TYPE_CMD, packetLen = (uint)body.Length };
            lock (_lockSending)
            {
                return SendRaw(header.ToBytes()) + SendRaw(body);
            }
        }

        public int SendDeviceData(byte[] data)
        {
            data = data ?? new byte[0];
            TcpPacketHeader header = new TcpPacketHeader { packetType = PACKET_TYPE_DATA };
            FTCHeader ftcHeader = new FTCHeader { JsonLength = 0, DataLength = (uint)data.Length };
            byte[] ftc = new byte[FTCHeader.SIZE];
            ftcHeader.Read(ftc, 0, ftc.Length);
            lock (_lockSending)
            {
                return SendRaw(header.ToBytes()) + SendRaw(ftc) + SendRaw(data);
            }
        }

        private int SendRaw(byte[] data)
        {
            try
            {
                if (SelfSocketData?.socket == null)
                    return 0;
                return Send(data, data.Length, 0);
            }
            catch (Exception e)
            {
                CLogger.LOG_ERR(ModuleName, "send failed: {0}", e.Message);
                return 0;
            }
        }

        private IRemoteUsbSocketListener[] Listeners()
        {
            lock (_listeners)
            {
                return _listeners.ToArray();
            }
        }

        protected override void Receive(object socketData)
        {
            var args = socketData as SocketData;
            if (args == null || args.socket == null)
                return;

            IRemoteUsbSocketListener[] listeners;
            lock (_listeners)
            {
                _connected = true;
                listeners = _listeners.ToArray();
            }
            foreach (var l in listeners)
                l.OnV3RemoteUsbConnected();

            int headerSize = Marshal.SizeOf(typeof(TcpPacketHeader));
            while (args.socket != null && args.socket.Connected)
            {
                try
                {
                    byte[] hdr = ReceiveAll(args, headerSize);
                    if (hdr == null)
                        break;
                    TcpPacketHeader header = TcpPacketHeader.FromBytes(hdr);
                    if (header.packetType == PACKET_TYPE_CMD)
                    {
                        byte[] body = ReceiveAll(args, (int)header.packetLen);
                        if (body == null)
                            break;
                        JsonNode node = JsonNode.Parse(Encoding.UTF8.GetString(body));
                        foreach (var l in Listeners())
                            l.OnRecvV3RemoteUsbCommand(node);
                    }
                    else if (header.packetType == PACKET_TYPE_DATA)
                    {
                        byte[] ftc = ReceiveAll(args, FTCHeader.SIZE);
                        if (ftc == null)
                            break;
                        FTCInfo info = new FTCInfo();
                        FTCHeader ftcHeader = new FTCHeader();
                        ftcHeader.Write(ftc, 0, ftc.Length);
                        info.Header = ftcHeader;
                        info.JsonBufferSize = (int)ftcHeader.JsonLength;
                        info.JsonBuffer = ReceiveAll(args, info.JsonBufferSize);
                        info.DataBufferSize = (int)ftcHeader.DataLength;
                        info.DataBuffer = ReceiveAll(args, info.DataBufferSize);
                        if (info.JsonBuffer == null || info.DataBuffer == null)
                            break;
                        foreach (var l in Listeners())
                            l.OnRecvV3RemoteUsbDeviceData(info);
                    }
                }
                catch (Exception e)
                {
                    CLogger.LOG_ERR(ModuleName, "receive failed: {0}", e.Message);
                    break;
                }
            }
            CLogger.LOG_INFO(ModuleName, "Leaving the remote USB receiving thread");
        }

        private static byte[] ReceiveAll(SocketData args, int len)
        {
            byte[] buf = new byte[len];
            int got = 0;
            while (got < len)
            {
                int n = args.socket.Receive(buf, got, len - got, 0);
                if (n <= 0)
                    return null;
                got += n;
            }
            return buf;
        }
    }
}
