using System;
using System.Runtime.InteropServices;
using System.Threading;

namespace solmetix.JalbeLio
{
    /// <summary>
    /// Managed face of the JalbeLio transport and crypto module (JalbeLioCtrl.dll). The module
    /// hands out one table of function pointers (DllInterface); every wrapper copies it once in
    /// LoadModule. Where the module can't be loaded, _interface stays null, IsModuleValid is false
    /// and every call returns ERROR_DLL without touching native code.
    /// </summary>
    public class JalbeLioBase : IDisposable
    {
        protected const int TIMEOUT_WAIT_MUTEX = 5000;

        [DllImport("JalbeLioCtrl.dll", EntryPoint = "SrjlGetInterface")]
        static extern private IntPtr DllGetInterface();

        /// <summary>
        /// The environment the connections of this process were set up with (FIPS, TLS 1.3,
        /// IPv6); JalbeLioConn.Init keeps the last one given.
        /// </summary>
        public static EnvParam EnvParam { get; set; } = new EnvParam();

        private IntPtr _handle = IntPtr.Zero; // DLL interface
        protected DllInterface _interface = null; // DLL interface
        protected Mutex _mutex = new Mutex();
        protected GCHandle _callbackParam = default; // customized parameter for callback function, the wrapper itself

        public string Name { get; private set; }

        /// <summary>
        /// withCallback allocates the GCHandle that the native callbacks pass back; the crypto
        /// wrappers take no callbacks.
        /// </summary>
        protected JalbeLioBase(bool withCallback, string name)
        {
            Name = name;
            if (withCallback)
            {
                _callbackParam = GCHandle.Alloc(this);
            }
        }

        protected void LoadModule()
        {
            try
            {
                _handle = DllGetInterface();
                if (_handle != IntPtr.Zero)
                {
                    _interface = Marshal.PtrToStructure<DllInterface>(_handle);
                    DumpLog(LOG_LEVEL.INFO, "module loaded");
                }
                else
                {
                    DumpLog(LOG_LEVEL.ERROR, "module interface not found");
                }
            }
            catch (DllNotFoundException)
            {
                DumpLog(LOG_LEVEL.ERROR, "module not found");
            }
            catch (EntryPointNotFoundException)
            {
                DumpLog(LOG_LEVEL.ERROR, "module interface not found");
            }
        }

        protected bool IsModuleValid()
        {
            return _handle != IntPtr.Zero && _interface != null;
        }

        protected virtual void DumpLog(LOG_LEVEL level, string msg)
        {
            System.Diagnostics.Debug.WriteLine($"[{GetType().FullName}][{level}] {msg}");
        }

        public virtual void Dispose()
        {
            if (_interface != null)
            {
                if (_interface.ReleaseInterface != IntPtr.Zero)
                {
                    ((DllDelegate.ReleaseInterface)Marshal.GetDelegateForFunctionPointer(_interface.ReleaseInterface, typeof(DllDelegate.ReleaseInterface))).Invoke(_handle);
                    _handle = IntPtr.Zero;
                }
                _interface = null;
            }

            if (_callbackParam.IsAllocated)
            {
                _callbackParam.Free();
            }
        }
    }

    /// <summary>
    /// The function table of JalbeLioCtrl.dll, in the order the module lays it out.
    /// </summary>
    [StructLayout(LayoutKind.Sequential)]
    public class DllInterface
    {
        public IntPtr ReleaseInterface;

        // connection
        public IntPtr ConnCreate;
        public IntPtr ConnRelease;
        public IntPtr ConnInit;
        public IntPtr ConnTcpConnect;
        public IntPtr ConnUdpConnectServer;
        public IntPtr ConnUdpConnectPeer;
        public IntPtr ConnUdpGetQuicStatus;
        public IntPtr ConnGetConnType;
        public IntPtr ConnSend;
        public IntPtr ConnRecv;
        public IntPtr ConnPeek;
        public IntPtr ConnAddTlv;
        public IntPtr ConnStartTlvReceiver;
        public IntPtr ConnSendTlv;
        public IntPtr ConnRecvTlv;

        // rsa
        public IntPtr RsaGenKey;
        public IntPtr RsaOutputKey;
        public IntPtr RsaCleanKey;
        public IntPtr RsaCreateEnc;
        public IntPtr RsaCreateDec;
        public IntPtr RsaCreateSigner;
        public IntPtr RsaCreateVerifier;
        public IntPtr RsaEncrypt;
        public IntPtr RsaDecrypt;
        public IntPtr RsaSign;
        public IntPtr RsaVerify;
        public IntPtr RsaOutput;
        public IntPtr RsaRelease;

        // cipher
        public IntPtr CipherGetInfo;
        public IntPtr CipherCreate;
        public IntPtr CipherUpdate;
        public IntPtr CipherFinal;
        public IntPtr CipherOutput;
        public IntPtr CipherRelease;
    }

    public static class DllDelegate
    {
        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        public delegate void ReleaseInterface(IntPtr handle);

        // callbacks
        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        public delegate void CallbackLog(LOG_LEVEL level, IntPtr msg, IntPtr param);
        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        public delegate void CallbackConnected(CONN_TYPE type, IntPtr param);
        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        public delegate void CallbackDisconnected(REASON reason, int statusCode, IntPtr param);
        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        public delegate void CallbackTlvData(IntPtr header, IntPtr payload, uint len, IntPtr param);

        // connection
        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        public delegate RESULT ConnCreate(ref IntPtr conn, IntPtr name, CallbackLog cbLog, CallbackConnected cbConnected, CallbackDisconnected cbDisconnected, IntPtr param);
        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        public delegate void ConnRelease(IntPtr conn);
        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        public delegate RESULT ConnInit(IntPtr conn, IntPtr envParam);
        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        public delegate RESULT ConnTcpConnect(IntPtr conn, IntPtr param, ref uint stop);
        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        public delegate RESULT ConnUdpConnectServer(IntPtr conn, IntPtr param);
        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        public delegate RESULT ConnUdpConnectPeer(IntPtr conn, IntPtr param);
        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        public delegate RESULT ConnUdpGetQuicStatus(IntPtr conn, IntPtr status);
        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        public delegate RESULT ConnGetConnType(IntPtr conn, out CONN_TYPE type);
        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        public delegate RESULT ConnSend(IntPtr conn, IntPtr data, uint len, ref uint stop);
        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        public delegate RESULT ConnRecv(IntPtr conn, IntPtr buffer, uint len, ref uint stop);
        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        public delegate RESULT ConnPeek(IntPtr conn, IntPtr buffer, uint len, ref uint stop, bool remove);
        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        public delegate RESULT ConnAddTlv(IntPtr conn, TLV_TYPE type, uint bufferSize, bool keepHeader, bool cbReceiver);
        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        public delegate RESULT ConnStartTlvReceiver(IntPtr conn, CallbackTlvData cbTlvData, IntPtr param);
        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        public delegate RESULT ConnSendTlv(IntPtr conn, TLV_TYPE type, IntPtr data, uint len, ref uint stop, ushort tag);
        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        public delegate RESULT ConnRecvTlv(IntPtr conn, TLV_TYPE type, IntPtr buffer, uint len, ref uint stop);

        // rsa
        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        public delegate bool RsaGenKey(uint bits, IntPtr priKeyPwd, uint priKeyPwdLen, IntPtr privateKeyLen, IntPtr publicKeyLen);
        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        public delegate bool RsaOutputKey(IntPtr privateKey, uint privateKeyLen, IntPtr publicKey, uint publicKeyLen);
        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        public delegate void RsaCleanKey();
        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        public delegate RESULT RsaCreateEnc(ref IntPtr evp, IntPtr pubKey);
        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        public delegate RESULT RsaCreateDec(ref IntPtr evp, IntPtr priKey, IntPtr priKeyPwd, uint priKeyPwdLen);
        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        public delegate RESULT RsaCreateSigner(ref IntPtr evp, IntPtr priKey, IntPtr priKeyPwd, uint priKeyPwdLen, bool forceSha256);
        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        public delegate RESULT RsaCreateVerifier(ref IntPtr evp, IntPtr pubKey, bool forceSha256);
        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        public delegate RESULT RsaEncrypt(IntPtr evp, IntPtr input, uint inputLen, IntPtr outputLen);
        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        public delegate RESULT RsaDecrypt(IntPtr evp, IntPtr input, uint inputLen, IntPtr outputLen);
        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        public delegate RESULT RsaSign(IntPtr evp, IntPtr input, uint inputLen, IntPtr outputLen);
        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        public delegate RESULT RsaVerify(IntPtr evp, IntPtr sign, uint signLen, IntPtr input, uint inputLen);
        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        public delegate RESULT RsaOutput(IntPtr evp, IntPtr output, uint outputLen);
        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        public delegate void RsaRelease(IntPtr evp);

        // cipher
        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        public delegate RESULT CipherGetInfo(IntPtr param, IntPtr keyLen, IntPtr ivLen, IntPtr blockLen);
        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        public delegate RESULT CipherCreate(ref IntPtr evp, IntPtr param);
        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        public delegate RESULT CipherUpdate(IntPtr evp, IntPtr input, uint inputLen);
        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        public delegate RESULT CipherFinal(IntPtr evp, IntPtr outputLen);
        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        public delegate RESULT CipherOutput(IntPtr evp, IntPtr output, uint outputLen);
        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        public delegate void CipherRelease(IntPtr evp);
    }
}
