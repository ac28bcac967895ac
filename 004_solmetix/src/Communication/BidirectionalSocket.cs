using System;
using System.Collections.Concurrent;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using solmetix.Log;

namespace solmetix.Communication
{
    /// <summary>
    /// The localhost socket that joins the processes of the client. The UI process is the server,
    /// every task process a client. The server numbers the clients from 1 in the order they
    /// connect and keeps them, closed ones too, with itself as 0, in SocketGroup; the first client
    /// is the hub (HubSocketId). Messages are framed by a UIReqHeader; Send with a plain socket id writes raw
    /// bytes for peers that speak their own protocol (ClipboardSocket).
    /// </summary>
    public class BidirectionalSocket : ILogSource
    {
        public enum RoleType
        {
            Server,
            Client,
        }

        public delegate void OnReceiveDelegate(UIReqHeader header, byte[] data, int bytesReceived, int socketId);

        public class SocketData
        {
            public int Id;
            public Socket socket;
            public byte[] data = new byte[BUFFER_SIZE];
            public int bytesReceived;
            public OnReceiveDelegate onReceive;
            internal readonly object lockSend = new object();
        }

        public const int BUFFER_SIZE = 64 * 1024;

        private int _lastId;

        public virtual string ModuleName { get { return "BidirectionalSocket"; } }

        public RoleType Role { get; private set; }

        public SocketData SelfSocketData { get; private set; } = new SocketData();

        public ConcurrentDictionary<int, SocketData> SocketGroup { get; } = new ConcurrentDictionary<int, SocketData>();

        public int HubSocketId { get; private set; }

        public BidirectionalSocket(RoleType role)
        {
            Role = role;
        }

        /// <summary>
        /// The server binds 127.0.0.1:port and accepts clients, a client connects to it. Returns the
        /// port, or -1 when it can't bind or connect.
        /// </summary>
        public virtual int Start(OnReceiveDelegate onReceive = null, int port = 3520)
        {
            Socket socket = new Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp);
            try
            {
                SelfSocketData.onReceive = onReceive;
                if (Role == RoleType.Server)
                {
                    socket.Bind(new IPEndPoint(IPAddress.Loopback, port));
                    socket.Listen(16);
                    SelfSocketData.socket = socket;
                    SocketGroup[SelfSocketData.Id] = SelfSocketData;
                    new Thread(Accept) { IsBackground = true }.Start();
                }
                else
                {
                    socket.Connect(new IPEndPoint(IPAddress.Loopback, port));
                    SelfSocketData.socket = socket;
                    new Thread(Receive) { IsBackground = true }.Start(SelfSocketData);
                }
            }
            catch (SocketException e)
            {
                CLogger.LOG_DEBUG(ModuleName, "Start on port {0} failed: {1}", port, e.SocketErrorCode);
                socket.Close();
                return -1;
            }
            return port;
        }

        private void Accept()
        {
            while (true)
            {
                Socket socket;
                try
                {
                    socket = SelfSocketData.socket?.Accept();
                }
                catch (Exception e) when (e is SocketException || e is ObjectDisposedException)
                {
                    break;
                }
                if (socket == null)
                {
                    break;
                }

                var socketData = new SocketData
                {
                    Id = Interlocked.Increment(ref _lastId),
                    socket = socket,
                    onReceive = SelfSocketData.onReceive,
                };
                if (HubSocketId == 0)
                {
                    HubSocketId = socketData.Id;
                }
                SocketGroup[socketData.Id] = socketData;
                new Thread(Receive) { IsBackground = true }.Start(socketData);
            }
        }

        /// <summary>
        /// Reads framed messages until the peer goes away, handing each to onReceive with the id of
        /// the socket it came on.
        /// </summary>
        protected virtual void Receive(object socketData)
        {
            var internalArgs = socketData as SocketData;
            if (internalArgs == null || internalArgs.socket == null)
            { return; }

            var header = new UIReqHeader();
            var headerBuffer = new byte[UIReqHeader.SIZE];
            try
            {
                while (internalArgs.socket.Connected)
                {
                    if (!ReceiveAll(internalArgs.socket, headerBuffer, UIReqHeader.SIZE))
                        break;
                    header.Write(headerBuffer, 0, UIReqHeader.SIZE);
                    if (header.length < 0)
                        break;
                    if (header.length > internalArgs.data.Length)
                        internalArgs.data = new byte[header.length];
                    if (!ReceiveAll(internalArgs.socket, internalArgs.data, header.length))
                        break;
                    internalArgs.bytesReceived = header.length;
                    internalArgs.onReceive?.Invoke(header, internalArgs.data, internalArgs.bytesReceived, internalArgs.Id);
                }
            }
            catch (Exception e) when (e is SocketException || e is ObjectDisposedException)
            {
            }

            CLogger.LOG_DEBUG(ModuleName, "Socket {0} closed", internalArgs.Id);
            internalArgs.socket.Close();
        }

        protected static bool ReceiveAll(Socket socket, byte[] buffer, int count)
        {
            int received = 0;
            while (received < count)
            {
                int n = socket.Receive(buffer, received, count - received, SocketFlags.None);
                if (n <= 0)
                    return false;
                received += n;
            }
            return true;
        }

        /// <summary>
        /// A client always sends to the server; the server to the client socketId.
        /// </summary>
        private SocketData FindSocket(int socketId)
        {
            if (Role == RoleType.Client)
                return SelfSocketData;
            SocketGroup.TryGetValue(socketId, out SocketData socketData);
            return socketData;
        }

        private int SendBytes(SocketData socketData, byte[] header, byte[] data, int len)
        {
            if (socketData?.socket == null || !socketData.socket.Connected)
                return 0;
            try
            {
                lock (socketData.lockSend)
                {
                    if (header != null)
                        socketData.socket.Send(header);
                    socketData.socket.Send(data, 0, len, SocketFlags.None);
                }
            }
            catch (Exception e) when (e is SocketException || e is ObjectDisposedException)
            {
                CLogger.LOG_DEBUG(ModuleName, "Send to socket {0} failed: {1}", socketData.Id, e.Message);
                return 0;
            }
            return len;
        }

        /// <summary>
        /// Sends len bytes of data as one message with the given tag. Returns the bytes sent, 0 when
        /// the socket is unknown or gone.
        /// </summary>
        public int Send(byte[] data, int len, UIReqTag tag, int socketId = 0)
        {
            var header = new UIReqHeader { tag = (int)tag, length = len };
            var headerBuffer = new byte[UIReqHeader.SIZE];
            header.Read(headerBuffer, 0, UIReqHeader.SIZE);
            return SendBytes(FindSocket(socketId), headerBuffer, data, len);
        }

        /// <summary>
        /// Sends len bytes of data as they are, with no header.
        /// </summary>
        public int Send(byte[] data, int len, int socketId)
        {
            return SendBytes(FindSocket(socketId), null, data, len);
        }

        public int Send(string json, int socketId = 0)
        {
            var bytes = Encoding.UTF8.GetBytes(json);
            return Send(bytes, bytes.Length, UIReqTag.JSON, socketId);
        }

        /// <summary>
        /// Sends data behind a RelayHeader for the server to pass on to target.
        /// </summary>
        public int RelaySend(byte[] data, int len, int source, int target, int socketId = 0)
        {
            var header = new RelayHeader { Target = (short)target, Source = (short)source, Length = len };
            var buffer = new byte[RelayHeader.SIZE + len];
            header.Read(buffer, 0, RelayHeader.SIZE);
            Array.Copy(data, 0, buffer, RelayHeader.SIZE, len);
            return Send(buffer, buffer.Length, UIReqTag.Relay, socketId);
        }

        /// <summary>
        /// With the defaults the json goes to the home process (the hub sends a target of -1 to
        /// HubSocketId), or from the home process to every session (UITask.HandleRelay).
        /// </summary>
        public int RelaySend(string json, int source = -1, int target = -1, int socketId = 0)
        {
            var bytes = Encoding.UTF8.GetBytes(json);
            return RelaySend(bytes, bytes.Length, source, target, socketId);
        }

        /// <summary>
        /// Closes the client socketId on the server; 0, or any id on a client, closes this end and,
        /// on the server, every client. Closed sockets stay in SocketGroup (the UI task ends once
        /// all of them are closed).
        /// </summary>
        public void Close(int socketId = 0)
        {
            if (Role == RoleType.Server && socketId != SelfSocketData.Id)
            {
                if (SocketGroup.TryGetValue(socketId, out SocketData socketData))
                {
                    socketData.socket?.Close();
                }
                return;
            }

            SelfSocketData.socket?.Close();
            if (Role == RoleType.Server)
            {
                foreach (var socketData in SocketGroup.Values)
                {
                    socketData.socket?.Close();
                }
            }
        }
    }
}
