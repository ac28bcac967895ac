using solmetix.JalbeLio;
using Xunit;

namespace solmetix.Tests
{
    // JalbeLioCtrl.dll and SRConsoleRendererCtrl.dll are not on this machine: the wrappers
    // take their own error path.
    public class NativeWrapperTests
    {
        [Fact]
        public void EvpWrappers_WithoutModule_ReturnErrorDll()
        {
            var rsa = new SREvpRsa();
            Assert.Equal(RESULT.ERROR_DLL, rsa.InitEnc("-----BEGIN PUBLIC KEY-----"));
            Assert.Equal(RESULT.ERROR_DLL, rsa.Encrypt(new byte[] { 1, 2, 3 }, out uint len));
            Assert.Equal(0u, len);
            Assert.False(rsa.GenRsaKey(2048, new byte[] { 1 }, out string privateKey, out string publicKey));
            Assert.Equal(string.Empty, privateKey);
            rsa.Dispose();

            var cipher = new SREvpCipher();
            var param = new EvpCipherParam { Algorithm = "AES-256-ECB" };
            Assert.Equal(RESULT.ERROR, cipher.GetInfo(param, out uint keyLen, out _, out _));
            Assert.Equal(0u, keyLen);
            Assert.Equal(RESULT.ERROR_DLL, cipher.Init(param));
            cipher.Dispose();
        }

        [Fact]
        public void ConsoleRenderer_WithoutModule_ReturnsErrorDll()
        {
            var renderer = new SRConsoleRenderer.ConsoleRenderer(null, null, null);
            Assert.Equal(SRConsoleRenderer.RESULT.ERROR_DLL, renderer.Init(new SRConsoleRenderer.InitParam { FontFamily = "Consolas" }));
            Assert.Equal(SRConsoleRenderer.RESULT.ERROR_DLL, renderer.Write(new byte[] { 65 }, 1));
            Assert.Equal(((ushort)0, (ushort)0), renderer.GetDisplaySize());
            renderer.Dispose();
        }
    }
}
