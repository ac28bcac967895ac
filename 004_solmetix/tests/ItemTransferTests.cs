using System;
using System.Collections.Concurrent;
using System.IO;
using System.Linq;
using System.Threading;
using solmetix.SrDataCh;
using Xunit;

namespace solmetix.Tests
{
    /// <summary>
    /// A file pushed from one item to another over a link that carries each packet as its
    /// 1460-byte image, in order, on another thread; the receiver's acks go back to the sender.
    /// </summary>
    public class ItemTransferTests : IDisposable
    {
        private readonly string _root = Path.Combine(Path.GetTempPath(), "itr" + Guid.NewGuid().ToString("N")) + Path.DirectorySeparatorChar;
        private readonly BlockingCollection<byte[]> _link = new BlockingCollection<byte[]>();
        private readonly BlockingCollection<DataPacketOtm> _replies = new BlockingCollection<DataPacketOtm>();

        public ItemTransferTests()
        {
            Directory.CreateDirectory(_root + "src");
            Directory.CreateDirectory(_root + "dst");
        }

        public void Dispose()
        {
            _link.CompleteAdding();
            Directory.Delete(_root, true);
        }

        private int Push(string name, int size, Func<DataPacketOtm, DataPacketOtm> tamper, out byte[] content)
        {
            content = new byte[size];
            new Random(size).NextBytes(content);
            File.WriteAllBytes(_root + "src/" + name, content);

            ItemTransfer sender = null;
            ItemTransfer receiver = new ItemTransfer(pkt =>
            {
                if (pkt.Pkt.Header.Trans == DataChannel.TS_FILE_TRANS_ACK)
                    sender.PacketAck();
                else if (pkt.Pkt.Header.Trans == DataChannel.TS_REQ_PKT)
                    sender.SendReqPkt(pkt);
                else
                    _replies.Add(pkt);
                return 0;
            }, null, null, null) { FilePath = _root + "dst/" };
            sender = new ItemTransfer(pkt =>
            {
                DataPacketOtm sent = tamper(pkt.Copy());
                if (sent != null)
                    _link.Add(DataPacketOtm.ToByteArray(sent).Take(DataPacket.LEN).ToArray());
                return DataPacket.LEN;
            }, null, null, null) { FileName = name, FilePath = _root + "src/" };
            sender.DataPkt.Pkt.Header.FMT = DataChannel.FMT_CLIENT_AUTOPUSH;
            sender.DataPkt.Pkt.Header.Timestamp = 0x12304599;
            sender.SetSupportAck(true);
            sender.SetAutoDel(true);
            sender.Start();

            string file = "";
            int res = DataChannel.RHS_SUCCESS;
            while (res == DataChannel.RHS_SUCCESS && _link.TryTake(out byte[] data, 20000))
            {
                DataPacketOtm pkt = new DataPacketOtm();
                pkt.Write(data, 0, data.Length);
                res = receiver.RecvResPkt(pkt, out _, out _, ref file);
            }
            if (_replies.TryTake(out DataPacketOtm reply, 1000) && reply.Pkt.Header.Trans == DataChannel.TS_DONE)
                sender.ProcTsDone();
            Assert.True(sender.Join(5000));
            return res;
        }

        [Fact]
        public void PushedFileArrivesWholeAndTheSourceIsDeleted()
        {
            // More than PKTCOUNT_PER_ROUND data packets, so the sender waits for an ack.
            int res = Push("big.bin", 400000, pkt => pkt, out byte[] content);

            Assert.Equal(DataChannel.RHS_NEWFILENOTIFY, res);
            Assert.Equal(content, File.ReadAllBytes(_root + "dst/big.bin"));
            Assert.False(File.Exists(_root + "dst/big.bin" + ItemTransfer.FN_TMPFILE_EXT));
            Assert.False(File.Exists(_root + "src/big.bin"));
        }

        [Fact]
        public void LostPacketIsAskedForAgain()
        {
            bool dropped = false;
            int res = Push("lost.bin", 5000, pkt =>
            {
                if (pkt.Pkt.Header.IndexPkt == 3 && !dropped)
                {
                    dropped = true;
                    return null;
                }
                return pkt;
            }, out byte[] content);

            Assert.True(dropped);
            Assert.Equal(DataChannel.RHS_NEWFILENOTIFY, res);
            Assert.Equal(content, File.ReadAllBytes(_root + "dst/lost.bin"));
        }

        [Fact]
        public void FileWithWrongMd5IsDroppedAndReported()
        {
            int res = Push("bad.bin", 3000, pkt =>
            {
                if (pkt.Pkt.Header.IndexPkt == 2)
                    pkt.Pkt.Data[10] ^= 0xFF;
                return pkt;
            }, out _);

            Assert.Equal(DataChannel.RHS_ERROR_CHECKSUM, res);
            Assert.False(File.Exists(_root + "dst/bad.bin"));
            Assert.True(File.Exists(_root + "src/bad.bin"));
        }
    }
}
