using System.Linq;
using System.Runtime.InteropServices;
using solmetix.Utilities;
using Xunit;

namespace solmetix.Tests
{
    public class UtilitiesTests
    {
        private static readonly byte[] Key = Enumerable.Range(1, 32).Select(i => (byte)i).ToArray();

        [Theory]
        [InlineData(40)]    // several blocks, the last one partial
        [InlineData(16)]    // exactly one block
        [InlineData(5)]     // less than one block
        public void AesApiCrypto_RoundTrips(int length)
        {
            byte[] plain = Enumerable.Range(0, length).Select(i => (byte)(i * 7 + 3)).ToArray();

            byte[] cipher = AesApiCrypto.AesApiEncrypt(plain, Key);

            Assert.Equal(length + 16, cipher.Length);
            Assert.NotEqual(plain, cipher.Skip(16).ToArray());
            Assert.Equal(plain, AesApiCrypto.AesApiDecrypt(cipher, Key));
        }

        [Fact]
        public void AesApiCrypto_RefusesBadKeyAndEmptyInput()
        {
            Assert.Null(AesApiCrypto.AesApiEncrypt(new byte[20], new byte[5]));
            Assert.Null(AesApiCrypto.AesApiEncrypt(new byte[0], Key));
            Assert.Null(AesApiCrypto.AesApiDecrypt(null, Key));
        }

        [Fact]
        public void BitFlags_GrowsAndRoundTripsThroughHex()
        {
            BitFlags flags = new BitFlags();
            flags.SetFlag(3, true);
            flags.SetFlag(100, true);
            flags.SetFlag(3, false);

            Assert.False(flags.IsFlagOn(3));
            Assert.True(flags.IsFlagOn(100));
            Assert.False(flags.IsFlagOn(1000));

            string hex = flags.ToHexString();
            Assert.Equal("10" + string.Concat(Enumerable.Repeat("00", 12)), hex);
            BitFlags copy = new BitFlags("0x" + hex);
            Assert.True(copy.IsFlagOn(100));
            Assert.Equal(new BitFlags("1F4").ToHexString(), new BitFlags("0x01f4").ToHexString());
        }

        [Fact]
        public void BitFlags_RejectsBadHex()
        {
            BitFlags flags = new BitFlags("05");

            Assert.False(flags.FromHexString("zz"));
            Assert.True(flags.IsFlagOn(0));
            Assert.True(flags.IsFlagOn(2));
        }

        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        private struct Sample
        {
            public byte A;
            public int B;
            public ushort C;
        }

        [Fact]
        public void MemoryOperation_StructRoundTripsAndPadsShortInput()
        {
            Sample s = new Sample { A = 0x11, B = 0x22334455, C = 0x6677 };

            byte[] bytes = MemoryOperation.StructToBytes(s);

            Assert.Equal(new byte[] { 0x11, 0x55, 0x44, 0x33, 0x22, 0x77, 0x66 }, bytes);
            Assert.Equal(s, MemoryOperation.BytesToStruct<Sample>(bytes));
            Sample shortRead = MemoryOperation.BytesToStruct<Sample>(new byte[] { 0x11, 0x55 });
            Assert.Equal(0x55, shortRead.B);
            Assert.Equal(0, shortRead.C);
        }
    }
}
