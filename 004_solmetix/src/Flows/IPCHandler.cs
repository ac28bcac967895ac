using System;
using System.Collections.Concurrent;
using System.IO;
using System.IO.Pipes;
using System.Runtime.InteropServices;
using System.Threading;
using solmetix.Log;
using solmetix.Utilities;

namespace common.IPC
{
    /// <summary>
    /// The processes of the client that talk over IPC: the V3 main program, a session (or
    /// background-actions) process of this program, and the update service.
    /// </summary>
    public enum IPC_ROLE : uint
    {
        SRC_MAIN = 1,
        SRC_SESSION = 2,
        SRC_UPDATE_SERVICE = 3,
    }

    /// <summary>
    /// The events of the IPC messages. The numbers the V3 program uses are not in the tree: these
    /// are this build's own, in the callers' order.
    /// </summary>
    public enum IPC_OBJ_EVENT : uint
    {
        COMMON_ERROR = 0,
        DATA_OBJECT_EVENT_REPORT_PACK_FOUND,
        SESSION_CONNECT,
        SESSION_ENDED,
        SESSION_FOCUS,
        SESSION_SYC_CLIPBOARD,
        SESSION_UPDATE_MENU,
        FORCE_CLOSE_SESSIONWND,
        FORCE_LOGOFF,
        UPDATE_ACCESS_TOKEN,
        UPDATE_FEATURES,
        UPDATE_POLICY_SRC,
        SHARE_MY_SCREEN,
        SHARE_SCREEN_LINK,
        SHOW_QUESTIONNAIRE,
        RESET_USERIDLE_TICK,
        RUN_DIAGNOSTIC_TOOL,
        RUN_SRCCLIENT,
        SRS_HOST_FEATURES_UPDATE_RESULT,
        SRS_HOST_MESSAGE_WARNING,
        SRS_HOST_MESSAGE_TM_WARNING,
        SRS_HOST_MESSAGE_TM_WARNING_DRAWING,
        SRS_HOST_MESSAGE_TM_WARNING_RESOLUTION,
    }

    /// <summary>
    /// Header of one IPC message; a packed message (SendWithPack) comes in several, numbered by
    /// dwPackIndex out of dwPackCount.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    public struct IPCHeader
    {
        public uint dwSender;
        public uint dwObjectEvent;
        public uint dwDestID;
        public uint dwParam;
        public uint dwPackID;
        public uint dwPackIndex;
        public uint dwPackCount;
        public uint dwDataLength;

        public static readonly int Length = Marshal.SizeOf(typeof(IPCHeader));
    }

    public interface IPCListener
    {
        /// <summary>A message whose sender waits for the reply.</summary>
        byte[] RecvBlockIPC(IPCHeader header, byte[] recvData);
        void RecvNonBlockIPC(IPCHeader header, byte[] recvData);
    }

    /// <summary>
    /// Sends IPC messages to the other processes of the client and receives those sent to its own
    /// role, over a local named pipe per role ("SRC_IPC_&lt;role&gt;").
    /// </summary>
    public class IPCHandler : ILogSource
    {
        const int PACK_SIZE = 0x10000;
        const string PIPE_PREFIX = "SRC_IPC_";

        private readonly IPC_ROLE _role;
        private readonly IPCListener _listener;
        private Thread _thread;
        private bool _stop = false;
        private int _packId = 0;
        private readonly ConcurrentDictionary<string, byte[][]> _packs = new ConcurrentDictionary<string, byte[][]>();

        public IPCHandler(IPC_ROLE role, IPCListener listener = null)
        {
            _role = role;
            _listener = listener;
        }

        public string ModuleName => "IPCHandler";

        /// <summary>
        /// Starts receiving the messages sent to this role (only with a listener).
        /// </summary>
        public void Run()
        {
            if (_listener == null || _thread != null)
                return;
            _thread = new Thread(Receive) { IsBackground = true, Name = ModuleName };
            _thread.Start();
        }

        public void Stop()
        {
            _stop = true;
        }

        public bool Send(IPC_ROLE target, IPC_OBJ_EVENT evt, int destID, int param, byte[] data, byte[] ext = null)
        {
            IPCHeader header = new IPCHeader
            {
                dwSender = (uint)_role,
                dwObjectEvent = (uint)evt,
                dwDestID = (uint)destID,
                dwParam = (uint)param,
                dwPackCount = 1,
            };
            return Write(target, header, Concat(data, ext));
        }

        /// <summary>
        /// Sends data of any size in numbered parts; the receiver joins them with RecvPackData.
        /// </summary>
        public bool SendWithPack(IPC_ROLE target, IPC_OBJ_EVENT evt, int destID, int param, byte[] data)
        {
            data = data ?? new byte[0];
            uint count = (uint)Math.Max(1, (data.Length + PACK_SIZE - 1) / PACK_SIZE);
            uint id = (uint)Interlocked.Increment(ref _packId);
            for (uint i = 0; i < count; i++)
            {
                int len = Math.Min(PACK_SIZE, data.Length - (int)i * PACK_SIZE);
                byte[] part = new byte[len];
                Array.Copy(data, i * PACK_SIZE, part, 0, len);
                IPCHeader header = new IPCHeader
                {
                    dwSender = (uint)_role,
                    dwObjectEvent = (uint)evt,
                    dwDestID = (uint)destID,
                    dwParam = (uint)param,
                    dwPackID = id,
                    dwPackIndex = i,
                    dwPackCount = count,
                };
                if (!Write(target, header, part))
                    return false;
            }
            return true;
        }

        /// <summary>
        /// Keeps one part of a packed message; complete is true once all its parts are in.
        /// </summary>
        public bool RecvPackData(IPCHeader header, byte[] recvData, out bool complete)
        {
            complete = false;
            if (header.dwPackCount == 0 || header.dwPackIndex >= header.dwPackCount)
                return false;

            byte[][] parts = _packs.GetOrAdd(PackKey(header), k => new byte[header.dwPackCount][]);
            if (parts.Length != header.dwPackCount)
                return false;
            parts[header.dwPackIndex] = recvData ?? new byte[0];
            complete = Array.TrueForAll(parts, p => p != null);
            return true;
        }

        /// <summary>
        /// The joined data of a complete packed message, which is then forgotten.
        /// </summary>
        public byte[] GetPackFullData(IPCHeader header)
        {
            if (!_packs.TryRemove(PackKey(header), out byte[][] parts))
                return null;
            using (MemoryStream ms = new MemoryStream())
            {
                foreach (byte[] p in parts)
                    ms.Write(p ?? new byte[0], 0, p?.Length ?? 0);
                return ms.ToArray();
            }
        }

        private static string PackKey(IPCHeader header)
        {
            return $"{header.dwSender}:{header.dwObjectEvent}:{header.dwPackID}";
        }

        private static byte[] Concat(byte[] a, byte[] b)
        {
            if (b == null || b.Length == 0)
                return a ?? new byte[0];
            byte[] all = new byte[(a?.Length ?? 0) + b.Length];
            a?.CopyTo(all, 0);
            b.CopyTo(all, a?.Length ?? 0);
            return all;
        }

        private bool Write(IPC_ROLE target, IPCHeader header, byte[] data)
        {
            header.dwDataLength = (uint)data.Length;
            try
            {
                using (var pipe = new NamedPipeClientStream(".", PIPE_PREFIX + (uint)target, PipeDirection.InOut))
                {
                    pipe.Connect(1000);
                    byte[] hdr = MemoryOperation.StructToBytes(header);
                    pipe.Write(hdr, 0, hdr.Length);
                    pipe.Write(data, 0, data.Length);
                    pipe.Flush();
                }
                return true;
            }
            catch (Exception e)
            {
                CLogger.LOG_ERR(ModuleName, "Send {0} to {1} failed: {2}", (IPC_OBJ_EVENT)header.dwObjectEvent, target, e.Message);
                return false;
            }
        }

        private void Receive()
        {
            while (!_stop)
            {
                try
                {
                    using (var pipe = new NamedPipeServerStream(PIPE_PREFIX + (uint)_role, PipeDirection.InOut, NamedPipeServerStream.MaxAllowedServerInstances))
                    {
                        pipe.WaitForConnection();
                        byte[] hdr = ReadAll(pipe, IPCHeader.Length);
                        if (hdr == null)
                            continue;
                        IPCHeader header = MemoryOperation.BytesToStruct<IPCHeader>(hdr);
                        byte[] data = ReadAll(pipe, (int)header.dwDataLength) ?? new byte[0];
                        _listener.RecvNonBlockIPC(header, data);
                    }
                }
                catch (Exception e)
                {
                    CLogger.LOG_ERR(ModuleName, "Receive failed: {0}", e.Message);
                    Thread.Sleep(1000);
                }
            }
        }

        private static byte[] ReadAll(Stream s, int len)
        {
            byte[] buf = new byte[len];
            int got = 0;
            while (got < len)
            {
                int n = s.Read(buf, got, len - got);
                if (n <= 0)
                    return null;
                got += n;
            }
            return buf;
        }
    }
}
