/*
 * Reads framed packets from a clipboard peer on a background receive loop and answers handshake
 * and port-request headers on the same socket. Start opens the listener through the base socket.
 * Receive then reads one fixed-size TcpPacketHeader at a time and branches on its packetType.
 * Command payloads and file-transfer parts go to the onReceive callback, tagged through one shared
 * UIReqHeader. Outgoing bytes go through SendV3CB2Data, which returns 0 when there is no socket or
 * the send throws.
 */
using System;
using System.Net.Sockets;
using System.Runtime.InteropServices;
using solmetix.Log;
using solmetix.Utilities;
using System.Text.Json.Nodes;
using solmetix.Sessions;
using solmetix.DragDrop;
using solmetix.Iris;
using System.Text;

namespace solmetix.Communication
{
    /// <summary>
    /// Clipboard channel built on BidirectionalSocket; each RoleType is passed straight to the
    /// base, and the receive loop is supplied by overriding Receive.
    /// </summary>
    public class ClipboardSocket : BidirectionalSocket, ILogSource
    {
        /// <summary>
        /// Declared with new so it hides the base constant; Start uses it as its default port.
        /// </summary>
        public new const int NET_CLIPBOARD_PORT = 3640;
        public override string ModuleName { get { return "ClipboardSocket"; } }

        public enum ClipboardVer { None, V1, V2 };

        /// <summary>
        /// Read by the receive loop when it answers a packetType 1 header: V2 gives connectionType
        /// 100, and None or V1 gives 101.
        /// </summary>
        public ClipboardVer Version
        {
            get;
            set;
        }
        public ClipboardSocket(RoleType role)
            : base(role)
        {
        }

        private object _lockSending = new object();
        /// <summary>
        /// Returns -2 without logging or starting when a socket already exists; otherwise it
        /// returns whatever the base Start returns.
        /// </summary>
        public override int Start(OnReceiveDelegate onReceive = null, int port = NET_CLIPBOARD_PORT)
        {
            if (base.SelfSocketData.socket != null)
            {
                return -2;
            }
            Log.CLogger.LOG_INFO(ModuleName, "Start V3Client receiver");
            return base.Start(onReceive, port);
        }
        public int SendV3CB2Data(string str)
        {
            byte[] btData = System.Text.Encoding.UTF8.GetBytes(str);
            return SendV3CB2Data(btData, btData.Length);
        }
        /// <summary>
        /// Returns 0 when there is no socket yet or when Send throws, because the exception is
        /// swallowed; otherwise it returns Send's result.
        /// </summary>
        public int SendV3CB2Data(byte[] btData, int nLen)
        {
            int ret = 0;
            try
            {
                if (SelfSocketData == null || SelfSocketData.socket == null)
                {
                    return ret;
                }
                ret = Send(btData, btData.Length, 0);
            }
            catch (Exception)
            {
            }
            return ret;
        }

        /// <summary>
        /// Runs until the socket disconnects, a read comes up short or an exception is thrown. Each
        /// pass consumes exactly one header plus the body that its packetType defines.
        /// </summary>
        protected override void Receive(object socketData)
        {
            var internalArgs = socketData as SocketData;
            if (internalArgs == null || internalArgs.socket == null)
            { return; }
            // One instance serves the whole loop, so the callback always gets the same object, and
            // its tag is overwritten for each packet type before the callback runs.
            UIReqHeader uiReqHeader = new UIReqHeader();
            while (internalArgs.socket != null && internalArgs.socket.Connected)
            {
                try
                {
                    //1. receive the TCP header of 12 bytes
                    int tcpHeaderSize = Marshal.SizeOf(typeof(TcpPacketHeader));

                    // A peer that closes, even within a header, ends the loop.
                    if (!ReceiveAll(internalArgs.socket, internalArgs.data, tcpHeaderSize))
                    {
                        break;
                    }

                    // The header is parsed from the front of internalArgs.data. For packetType 2
                    // the same buffer is then overwritten with the payload.
                    TcpPacketHeader respTcpHeader = TcpPacketHeader.FromBytes(internalArgs.data);
                    // Handshake: the received header is sent back with only connectionType
                    // changed, which tells the peer which clipboard version this side speaks.
                    if (respTcpHeader.packetType == 1)
                    {
                        if (Version == ClipboardVer.V2)
                            respTcpHeader.connectionType = 100;
                        else
                            respTcpHeader.connectionType = 101;

                        //Send! Don't delete it! Dock should get V3 notification.
                        byte[] btData = respTcpHeader.ToBytes();
                        SendV3CB2Data(btData, btData.Length);
                        Log.CLogger.LOG_INFO(ModuleName, string.Format("Send tcpHeader, {0}, {1}",
                            btData.Length, respTcpHeader.connectionType));
                    }
                    else if (respTcpHeader.packetType == 2)
                    {
                        Log.CLogger.LOG_INFO(ModuleName, "Receive TCP_PACKET_TYPE_CMD");
                        uiReqHeader.tag = 0;
                        // On a short read bytesReceived becomes 0, which fails the length check
                        // below, so the callback never sees a partial command.
                        internalArgs.bytesReceived = ReceiveAll(internalArgs.socket, internalArgs.data, (int)respTcpHeader.packetLen) ? (int)respTcpHeader.packetLen : 0;

                        if (internalArgs.bytesReceived == respTcpHeader.packetLen && internalArgs.onReceive != null)
                        {
                            internalArgs.onReceive(uiReqHeader, internalArgs.data, internalArgs.bytesReceived, 0);
                        }
                    }
                    else if (respTcpHeader.packetType == 4)
                    {/* request VServerPort */
                        // A port request is answered by echoing the header unchanged. The tag is
                        // set, but no callback runs for this type.
                        uiReqHeader.tag = 1;
                        byte[] btData = respTcpHeader.ToBytes();
                        SendV3CB2Data(btData, btData.Length);
                    }
                    else if (respTcpHeader.packetType == 5)
                    {
                        Log.CLogger.LOG_INFO(ModuleName, "Receive TCP_PACKET_TYPE_DATA");
                        uiReqHeader.tag = 2;
                        FTCInfo vftcInfo = new FTCInfo();
                        byte[] headerBuffer = new Byte[8]; ;

                        // A file-transfer packet arrives as an 8-byte FTCHeader, then JsonLength
                        // bytes of JSON, then DataLength bytes of data. Each part goes to
                        // onReceive with tag 2 in that order, so a receiver can tell them apart by
                        // order.
                        internalArgs.bytesReceived = ReceiveAll(internalArgs.socket, headerBuffer, 8) ? 8 : 0;

                        if (internalArgs.bytesReceived == 8)
                        {
                            FTCHeader vftcHeader = new FTCHeader();
                            vftcHeader.Write(headerBuffer, 0, internalArgs.bytesReceived);
                            vftcInfo.Header = vftcHeader;
                            Log.CLogger.LOG_DEBUG(ModuleName, "TCP_PACKET_TYPE_DATA recv ftc header JsonSize: {0}, DataSize: {1}", vftcHeader.JsonLength, vftcHeader.DataLength);
                            if (internalArgs.onReceive != null)
                            {
                                internalArgs.onReceive(uiReqHeader, headerBuffer, internalArgs.bytesReceived, 0);
                            }
                            // A zero length skips its read and callback, so a header with
                            // JsonLength 0 and DataLength 10 yields two callbacks: the header and
                            // the data.
                            if (vftcInfo.Header.JsonLength > 0)
                            {
                                vftcInfo.JsonBuffer = new Byte[vftcInfo.Header.JsonLength];
                                vftcInfo.JsonBufferSize = (int)vftcInfo.Header.JsonLength;

                                internalArgs.bytesReceived = ReceiveAll(internalArgs.socket, vftcInfo.JsonBuffer, vftcInfo.JsonBufferSize) ? vftcInfo.JsonBufferSize : 0;

                                if (internalArgs.bytesReceived == vftcInfo.JsonBufferSize)
                                {
                                    if (internalArgs.onReceive != null)
                                    {
                                        internalArgs.onReceive(uiReqHeader, vftcInfo.JsonBuffer, vftcInfo.JsonBufferSize, 0);
                                    }
                                }
                            }

                            if (vftcInfo.Header.DataLength > 0)
                            {
                                vftcInfo.DataBuffer = new Byte[vftcInfo.Header.DataLength];
                                vftcInfo.DataBufferSize = (int)vftcInfo.Header.DataLength;

                                internalArgs.bytesReceived = ReceiveAll(internalArgs.socket, vftcInfo.DataBuffer, vftcInfo.DataBufferSize) ? vftcInfo.DataBufferSize : 0;

                                if (internalArgs.bytesReceived == vftcInfo.DataBufferSize)
                                {
                                    if (internalArgs.onReceive != null)
                                    {
                                        internalArgs.onReceive(uiReqHeader, vftcInfo.DataBuffer, vftcInfo.DataBufferSize, 0);
                                    }
                                }
                            }
                        }

                    }
                }
                catch (Exception ex)
                {
                    // Any exception, including one from the callback, ends the thread instead of
                    // resyncing on the stream.
                    Log.CLogger.LOG_INFO(ModuleName, string.Format("Receive v3 cb data failed: {0}", ex.Message));
                    break;
                }
            }

            Log.CLogger.LOG_INFO(ModuleName, "Leaving receiving v3 cb data thread...");
        }



    }
}
