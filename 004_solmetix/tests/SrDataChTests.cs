using System;
using System.Linq;
using solmetix.SrDataCh;
using Xunit;

namespace solmetix.Tests
{
    public class SrDataChTests
    {
        private static DataPacketOtm SamplePacket()
        {
            DataPacketOtm pkt = new DataPacketOtm();
            pkt.Pkt.Header.PluginID = 0x1234;
            pkt.Pkt.Header.FMT = DataChannel.FMT_CLIENT_AUTOPUSH;
            pkt.Pkt.Header.Trans = DataChannel.TS_REQ_PKT;
            pkt.Pkt.Header.Timestamp = 0x12345678;
            pkt.Pkt.Header.TotalPkt = 7;
            pkt.Pkt.Header.IndexPkt = 3;
            pkt.Pkt.Header.Length = 30;
            pkt.Pkt.Header.Reserve = DataChannel.RSV_ACK;
            pkt.Pkt.Data[0] = 0xAB;
            pkt.Pkt.Data[pkt.Pkt.Data.Length - 1] = 0xCD;
            pkt.Info.SrcID = 9;
            return pkt;
        }

        [Fact]
        public void DataPacketOtm_WritesAndReadsBack()
        {
            DataPacketOtm pkt = SamplePacket();

            byte[] image = DataPacketOtm.ToByteArray(pkt);
            DataPacketOtm back = DataPacketOtm.FromByteArray(image);

            Assert.Equal(DataPacket.LEN + OTMInfo.LEN, image.Length);
            Assert.Equal(24, DataPacket.LEN - pkt.Pkt.Data.Length);
            Assert.Equal(new byte[] { 0x78, 0x56, 0x34, 0x12 }, image.Skip(8).Take(4).ToArray());
            Assert.Equal(pkt.Pkt.Header.PluginID, back.Pkt.Header.PluginID);
            Assert.Equal(pkt.Pkt.Header.Trans, back.Pkt.Header.Trans);
            Assert.Equal(pkt.Pkt.Header.Timestamp, back.Pkt.Header.Timestamp);
            Assert.Equal(pkt.Pkt.Header.IndexPkt, back.Pkt.Header.IndexPkt);
            Assert.Equal(pkt.Pkt.Header.Length, back.Pkt.Header.Length);
            Assert.Equal(pkt.Pkt.Header.Reserve, back.Pkt.Header.Reserve);
            Assert.Equal(pkt.Pkt.Data, back.Pkt.Data);
            Assert.Equal(9, back.Info.SrcID);

            // A buffer shorter than LEN holds the header and the start of the payload.
            DataPacketOtm part = DataPacketOtm.FromByteArray(image.Take(100).ToArray());
            Assert.Equal(pkt.Pkt.Header.PluginID, part.Pkt.Header.PluginID);
            Assert.Equal(0xAB, part.Pkt.Data[0]);
            Assert.Equal(0, part.Pkt.Data[part.Pkt.Data.Length - 1]);
        }

        [Fact]
        public void DataPacketOtm_ChecksumIsXorAfterTheFirstByte()
        {
            DataPacketOtm pkt = SamplePacket();
            pkt.UpdateCheckSum();
            byte[] image = DataPacketOtm.ToByteArray(pkt);
            byte expected = 0;
            for (int i = 1; i < pkt.Pkt.Header.Length; i++)
                expected ^= image[i];

            Assert.Equal(expected, pkt.Pkt.Header.CheckSum);
            Assert.Equal(expected, image[0]);

            pkt.Pkt.Header.Length = 2000;   // longer than the packet image
            pkt.UpdateCheckSum();
            Assert.Equal(0, pkt.Pkt.Header.CheckSum);
        }

        [Fact]
        public void FileTransferHeader_WritesAndReadsBack()
        {
            FileTransferHeader header = new FileTransferHeader { WParam = 253, LParam = 7, DataSize = 1000 };
            header.Version[0] = 2;
            header.Res[43] = 0xEE;

            byte[] buffer = new byte[FileTransferHeader.LEN];
            Assert.Equal(FileTransferHeader.LEN, header.Read(buffer, 0, buffer.Length));
            FileTransferHeader back = new FileTransferHeader();
            back.Write(buffer);

            Assert.Equal(253, back.FileType);
            Assert.Equal(7u, back.LParam);
            Assert.Equal(1000, back.DataLength);
            Assert.Equal(header.Version, back.Version);
            Assert.Equal(header.Res, back.Res);
            // Version goes first on the wire, then WParam.
            Assert.Equal(253, BitConverter.ToInt32(buffer, 8));
        }

        [Fact]
        public void FileTransferHeader_StopsAtTheFirstFieldThatDoesNotFit()
        {
            FileTransferHeader header = new FileTransferHeader { WParam = 1, LParam = 2, DataSize = 3 };

            Assert.Equal(16, header.Read(new byte[18], 0, 18));

            FileTransferHeader back = new FileTransferHeader { DataSize = 99 };
            byte[] buffer = new byte[FileTransferHeader.LEN];
            header.Read(buffer, 0, buffer.Length);
            back.Write(buffer.Take(16).ToArray());
            Assert.Equal(2u, back.LParam);
            Assert.Equal(99u, back.DataSize);
        }
    }
}
