using System;
using System.Linq;
using solmetix.Iris;
using Xunit;

namespace solmetix.Tests
{
    public class IrisPacketTests
    {
        [Fact]
        public void LiteProbeAck_ReadsBackWhatItWrites_BigEndian()
        {
            var ack = new LITE_PROBE_ACK { type = 0x0102, size = LITE_PROBE_ACK.SIZE, oem_id = 0x11223344, dev_id = 0x5566, pw_requested = 1, signature = 0xA1B2C3D4, netdev_type = 7 };
            ack.servername[0] = (byte)'S';
            ack.phyaddr[5] = 0xEE;
            byte[] buffer = new byte[ack.Length];

            Assert.Equal(ack.Length, ack.Read(buffer, 0, LITE_PROBE_ACK.SIZE));
            // HDR type and size, then oem_id, network byte order
            Assert.Equal(new byte[] { 0x01, 0x02, 0x00, 132, 0x11, 0x22, 0x33, 0x44, 0x55, 0x66 }, buffer.Take(10).ToArray());

            var copy = new LITE_PROBE_ACK();
            copy.Write(buffer, 0, LITE_PROBE_ACK.SIZE);
            Assert.Equal((ushort)0x0102, copy.type);
            Assert.Equal(0x11223344u, copy.oem_id);
            Assert.Equal((ushort)0x5566, copy.dev_id);
            Assert.Equal(1, copy.pw_requested);
            Assert.Equal((byte)'S', copy.servername[0]);
            Assert.Equal(0xA1B2C3D4u, copy.signature);
            Assert.Equal((ushort)7, copy.netdev_type);
            Assert.Equal(0xEE, copy.phyaddr[5]);
        }

        [Fact]
        public void LiteProbe_WritesOnlyWholeFields()
        {
            var probe = new LITE_PROBE { type = 1, size = LITE_PROBE.SIZE, version = 0x01020304 };
            byte[] buffer = new byte[probe.Length];

            // a body limit of 5 takes version (4) but not dev_id (2)
            Assert.Equal(HDR.SIZE + 4, probe.Read(buffer, 0, 5));
            Assert.Equal(new byte[] { 0x00, 0x01, 0x00, 36, 0x01, 0x02, 0x03, 0x04, 0x00 }, buffer.Take(9).ToArray());
        }

        [Fact]
        public void CommandMsg_RoundTrips_InHostOrder()
        {
            var msg = new CommandMsg { pluginID = 0x0102, msgType = 3, wparam = 0x0A0B0C0D, lparam = 42 };
            msg.res[51] = 9;
            byte[] buffer = new byte[CommandMsg.SIZE];

            Assert.Equal(CommandMsg.SIZE, msg.Read(buffer, 0, buffer.Length));
            Assert.Equal(BitConverter.GetBytes((ushort)0x0102), buffer.Take(2).ToArray());
            Assert.Equal(BitConverter.GetBytes(0x0A0B0C0Du), buffer.Skip(4).Take(4).ToArray());

            var copy = new CommandMsg();
            copy.Write(buffer, 0, 12);          // header and params only: res keeps its old bytes
            Assert.Equal(42u, copy.lparam);
            Assert.Equal(0, copy.res[51]);
            copy.Write(buffer, 0, buffer.Length);
            Assert.Equal((ushort)0x0102, copy.pluginID);
            Assert.Equal((ushort)3, copy.msgType);
            Assert.Equal(0x0A0B0C0Du, copy.wparam);
            Assert.Equal(9, copy.res[51]);
        }

        [Fact]
        public void FTCHeader_RoundTrips()
        {
            var header = new FTCHeader { JsonLength = 17, DataLength = 0x01000000 };
            byte[] buffer = new byte[FTCHeader.SIZE];

            Assert.Equal(FTCHeader.SIZE, header.Read(buffer, 0, buffer.Length));
            Assert.Equal(4, header.Read(new byte[FTCHeader.SIZE], 0, 7));

            var copy = new FTCHeader();
            copy.Write(buffer, 0, buffer.Length);
            Assert.Equal(17u, copy.JsonLength);
            Assert.Equal(0x01000000u, copy.DataLength);
        }
    }
}
