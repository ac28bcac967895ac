using System;
using System.Collections.Generic;
using solmetix.JalbeLio;
using solmetix.Log;
using solmetix.SrDataCh;

namespace solmetix.Sessions.FTC
{
    /// <summary>
    /// Request queue of the legacy file manager: requests go out one at a time on the data channel,
    /// the next only after the response (FMT with the 0x80 bit) of the one sent before.
    /// </summary>
    public class FMReqQueue : ILogSource
    {
        private readonly object _lock = new object();
        private readonly Queue<DataPacket> _queue = new Queue<DataPacket>();
        private JalbeLioMgr _socketManager;
        private DataPacket _pending;

        public string ModuleName => GetType().Name;

        public FMReqQueue(JalbeLioMgr socketManager)
        {
            _socketManager = socketManager;
        }

        public void SetSocketMgr(JalbeLioMgr socketManager)
        {
            lock (_lock)
            {
                _socketManager = socketManager;
            }
        }

        /// <summary>
        /// Queues a request and sends it at once when no other is waiting for its response.
        /// </summary>
        public bool AddRequest(DataPacket pkt)
        {
            if (pkt == null)
                return false;
            lock (_lock)
            {
                _queue.Enqueue(pkt);
            }
            return DoNextRequest();
        }

        /// <summary>
        /// Takes the response to the request sent last; the queue may then send the next one.
        /// </summary>
        public void Response(DataPacket pkt)
        {
            lock (_lock)
            {
                if (_pending != null && pkt != null && (pkt.Header.FMT & 0x7F) == (_pending.Header.FMT & 0x7F))
                    _pending = null;
            }
        }

        /// <summary>
        /// Sends the next queued request if none is waiting for its response. False when nothing
        /// could be sent.
        /// </summary>
        public bool DoNextRequest()
        {
            DataPacket pkt;
            JalbeLioMgr socketManager;
            lock (_lock)
            {
                if (_pending != null || _queue.Count == 0)
                    return false;
                pkt = _queue.Dequeue();
                socketManager = _socketManager;
                _pending = pkt;
            }

            if (socketManager == null || socketManager.DataPush(pkt.Data, pkt.Header.Length, pkt.Header.FMT, pkt.Header.Trans) != RESULT.OK)
            {
                CLogger.LOG_ERR(ModuleName, "request 0x{0:X2} not sent", pkt.Header.FMT);
                lock (_lock)
                {
                    _pending = null;
                }
                return false;
            }
            return true;
        }

        /// <summary>
        /// XOR of the packet's bytes from 1 up to Header.Length - 1 (byte 0 holds the checksum), as the
        /// data channel checks it.
        /// </summary>
        public static byte Checksum(DataPacket pkt)
        {
            byte[] data = new byte[DataPacket.LEN];
            pkt.Read(data, 0, data.Length);
            byte checksum = 0;
            if (pkt.Header.Length <= data.Length)
            {
                for (int i = 1; i < pkt.Header.Length; i++)
                    checksum ^= data[i];
            }
            return checksum;
        }

        public void Reset()
        {
            lock (_lock)
            {
                _queue.Clear();
                _pending = null;
            }
        }
    }
}
