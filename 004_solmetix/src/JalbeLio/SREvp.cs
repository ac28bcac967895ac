/*
 * Wraps a natively loaded module in two classes: SREvpRsa for RSA key generation, encryption,
 * decryption, signing and verification, and SREvpCipher for a cipher described by EvpCipherParam.
 * Every operation takes _mutex with TIMEOUT_WAIT_MUTEX, copies managed input into AllocHGlobal
 * memory, turns a function pointer from _interface into a delegate, invokes it and frees the
 * memory before releasing the lock. Each instance holds at most one native context in _evp,
 * created by an Init call and released in Dispose. Results come in two steps: an operation reports
 * an output length, then Output copies that many bytes into a caller buffer.
 */
using System;
using System.Runtime.InteropServices;

namespace solmetix.JalbeLio
{
    public class SREvpRsa : JalbeLioBase
    {
        /// <summary>
        /// Native context handle; zero means no context yet. The create functions write it through
        /// ref, and the Init methods refuse to run while it is nonzero.
        /// </summary>
        private IntPtr _evp = IntPtr.Zero;

        public SREvpRsa()
            : base(false, String.Empty)
        {
            // Loads the native module up front; later methods check IsModuleValid rather than
            // loading on demand.
            LoadModule();
        }

        #region Virtual Functions

        public override void Dispose()
        {
            // If the mutex is not acquired within the timeout, nothing is released, including
            // base.Dispose.
            if (_mutex.WaitOne(TIMEOUT_WAIT_MUTEX))
            {
                if (_evp != IntPtr.Zero)
                {
                    // _evp is reset only when a release function exists, so without one the handle
                    // stays set.
                    if (_interface.RsaRelease != IntPtr.Zero)
                    {
                        ((DllDelegate.RsaRelease)Marshal.GetDelegateForFunctionPointer(_interface.RsaRelease, typeof(DllDelegate.RsaRelease))).Invoke(_evp);
                        _evp = IntPtr.Zero;
                    }
                }
                base.Dispose();
                _mutex.ReleaseMutex();
            }
        }

        #endregion

        #region Helper Functions

        /// <summary>
        /// Two-phase key export: RsaGenKey generates the pair and reports each key's length, then
        /// RsaOutputKey fills buffers of exactly those lengths. The result is false with empty
        /// strings on timeout, invalid module or native failure. It does not use or change _evp.
        /// </summary>
        public bool GenRsaKey(uint bits, byte[] priKeyPwd, out string privateKey, out string publicKey)
        {
            privateKey = String.Empty;
            publicKey = String.Empty;
            bool ret = false;

            if (_mutex.WaitOne(TIMEOUT_WAIT_MUTEX))
            {
                if (IsModuleValid())
                {
                    IntPtr priKeyPwdPtr = Marshal.AllocHGlobal(priKeyPwd.Length);
                    Marshal.Copy(priKeyPwd, 0, priKeyPwdPtr, priKeyPwd.Length);

                    // Four-byte slots for the native length out-parameters, read back with
                    // ReadInt32 and cast to uint.
                    IntPtr privateKeyLenPtr = Marshal.AllocHGlobal(4);
                    IntPtr publicKeyLenPtr = Marshal.AllocHGlobal(4);
                    ret = ((DllDelegate.RsaGenKey)Marshal.GetDelegateForFunctionPointer(_interface.RsaGenKey, typeof(DllDelegate.RsaGenKey))).Invoke(bits, priKeyPwdPtr, (uint)priKeyPwd.Length, privateKeyLenPtr, publicKeyLenPtr);
                    uint privateKeyLen = 0;
                    uint publicKeyLen = 0;
                    if (ret)
                    {
                        privateKeyLen = (uint)Marshal.ReadInt32(privateKeyLenPtr);
                        publicKeyLen = (uint)Marshal.ReadInt32(publicKeyLenPtr);
                    }
                    // The length slots can be freed here because both values were already copied
                    // into locals.
                    Marshal.FreeHGlobal(priKeyPwdPtr);
                    Marshal.FreeHGlobal(privateKeyLenPtr);
                    Marshal.FreeHGlobal(publicKeyLenPtr);

                    // If either length is zero the second phase is skipped and ret keeps the value
                    // RsaGenKey returned.
                    if (ret && privateKeyLen != 0 && publicKeyLen != 0)
                    {
                        IntPtr privateKeyPtr = Marshal.AllocHGlobal((int)privateKeyLen);
                        IntPtr publicKeyPtr = Marshal.AllocHGlobal((int)publicKeyLen);

                        ret = ((DllDelegate.RsaOutputKey)Marshal.GetDelegateForFunctionPointer(_interface.RsaOutputKey, typeof(DllDelegate.RsaOutputKey))).Invoke(privateKeyPtr, privateKeyLen, publicKeyPtr, publicKeyLen);

                        if (ret)
                        {
                            // PtrToStringAnsi stops at the first null byte, so the key text ends
                            // at the native terminator, not at the buffer length.
                            privateKey = Marshal.PtrToStringAnsi(privateKeyPtr);
                            publicKey = Marshal.PtrToStringAnsi(publicKeyPtr);
                        }

                        Marshal.FreeHGlobal(privateKeyPtr);
                        Marshal.FreeHGlobal(publicKeyPtr);
                    }
                }
                // RsaCleanKey runs after every attempt while the module is valid, whether
                // generation succeeded or failed.
                if (IsModuleValid())
                {
                    ((DllDelegate.RsaCleanKey)Marshal.GetDelegateForFunctionPointer(_interface.RsaCleanKey, typeof(DllDelegate.RsaCleanKey))).Invoke();
                }
                _mutex.ReleaseMutex();
            }
            return ret;
        }

        //enccrypt function
        public RESULT InitEnc(string pubKey)
        {
            // Both early checks run before the mutex is taken, so they return without waiting.
            if (!IsModuleValid()) { return RESULT.ERROR_DLL; }
            if (_evp != IntPtr.Zero) { return RESULT.ERROR_INITIALIZED; }

            RESULT ret = RESULT.ERROR;
            if (_mutex.WaitOne(TIMEOUT_WAIT_MUTEX))
            {
                IntPtr pubKeyPtr = Marshal.StringToHGlobalAnsi(pubKey);
                // Passing _evp by ref lets the native create call store the new context straight
                // into the field.
                ret = ((DllDelegate.RsaCreateEnc)Marshal.GetDelegateForFunctionPointer(_interface.RsaCreateEnc, typeof(DllDelegate.RsaCreateEnc))).Invoke(ref _evp, pubKeyPtr);
                // The ANSI copy of the key is freed as soon as the create call returns.
                Marshal.FreeHGlobal(pubKeyPtr);
                _mutex.ReleaseMutex();
            }
            return ret;
        }

        public RESULT InitDec(string priKey, byte[] priKeyPwd)
        {
            if (!IsModuleValid()) { return RESULT.ERROR_DLL; }
            // A second Init on the same instance returns ERROR_INITIALIZED; a new context requires
            // a new instance, since only Dispose clears _evp.
            if (_evp != IntPtr.Zero) { return RESULT.ERROR_INITIALIZED; }

            RESULT ret = RESULT.ERROR;
            if (_mutex.WaitOne(TIMEOUT_WAIT_MUTEX))
            {
                IntPtr priKeyPtr = Marshal.StringToHGlobalAnsi(priKey);
                IntPtr priKeyPwdPtr = Marshal.AllocHGlobal(priKeyPwd.Length);
                Marshal.Copy(priKeyPwd, 0, priKeyPwdPtr, priKeyPwd.Length);
                ret = ((DllDelegate.RsaCreateDec)Marshal.GetDelegateForFunctionPointer(_interface.RsaCreateDec, typeof(DllDelegate.RsaCreateDec))).Invoke(ref _evp, priKeyPtr, priKeyPwdPtr, (uint)priKeyPwd.Length);
                Marshal.FreeHGlobal(priKeyPtr);
                Marshal.FreeHGlobal(priKeyPwdPtr);
                _mutex.ReleaseMutex();
            }
            return ret;
        }

        /// <summary>
        /// Passes the current _evp to the native encrypt and returns only the result length; the
        /// bytes are fetched afterwards with Output. For example, outputLen 256 means the caller
        /// allocates byte[256] and calls Output. outputLen stays 0 on timeout or failure.
        /// </summary>
        public RESULT Encrypt(byte[] data, out uint outputLen)
        {
            outputLen = 0;
            if (!IsModuleValid()) { return RESULT.ERROR_DLL; }

            RESULT ret = RESULT.ERROR;
            if (_mutex.WaitOne(TIMEOUT_WAIT_MUTEX))
            {
                IntPtr inputPtr = Marshal.AllocHGlobal(data.Length);
                Marshal.Copy(data, 0, inputPtr, data.Length);


                // Out slot for the native result length, read only when the call reports
                // SUCCESSED.
                IntPtr outputLenPtr = Marshal.AllocHGlobal(4);
                ret = ((DllDelegate.RsaEncrypt)Marshal.GetDelegateForFunctionPointer(_interface.RsaEncrypt, typeof(DllDelegate.RsaEncrypt)))
                    .Invoke(_evp, inputPtr, (uint)data.Length, outputLenPtr);
                if (ret == RESULT.SUCCESSED)
                {
                    outputLen = (uint)Marshal.ReadInt32(outputLenPtr);
                }
                Marshal.FreeHGlobal(inputPtr);
                Marshal.FreeHGlobal(outputLenPtr);
                _mutex.ReleaseMutex();
            }
            return ret;
        }

        /// <summary>
        /// Same flow as Encrypt with the decrypt entry point: the length comes back here and the
        /// plaintext comes from Output.
        /// </summary>
        public RESULT Decrypt(byte[] data, out uint outputLen)
        {
            outputLen = 0;
            if (!IsModuleValid()) { return RESULT.ERROR_DLL; }

            RESULT ret = RESULT.ERROR;
            if (_mutex.WaitOne(TIMEOUT_WAIT_MUTEX))
            {
                IntPtr inputPtr = Marshal.AllocHGlobal(data.Length);
                Marshal.Copy(data, 0, inputPtr, data.Length);
                IntPtr outputLenPtr = Marshal.AllocHGlobal(4);
                ret = ((DllDelegate.RsaDecrypt)Marshal.GetDelegateForFunctionPointer(_interface.RsaDecrypt, typeof(DllDelegate.RsaDecrypt)))
                    .Invoke(_evp, inputPtr, (uint)data.Length, outputLenPtr);
                if (ret == RESULT.SUCCESSED)
                {
                    outputLen = (uint)Marshal.ReadInt32(outputLenPtr);
                }
                Marshal.FreeHGlobal(inputPtr);
                Marshal.FreeHGlobal(outputLenPtr);
                _mutex.ReleaseMutex();
            }
            return ret;
        }

        //sign function 
        public RESULT InitSigner(string priKey, byte[] priKeyPwd, bool forceSha256 = false)
        {
            // Same guards as the other Init methods; this instance can hold only one context,
            // whatever its kind.
            if (!IsModuleValid()) { return RESULT.ERROR_DLL; }
            if (_evp != IntPtr.Zero) { return RESULT.ERROR_INITIALIZED; }
            RESULT ret = RESULT.ERROR;
            if (_mutex.WaitOne(TIMEOUT_WAIT_MUTEX))
            {
                IntPtr priKeyPtr = Marshal.StringToHGlobalAnsi(priKey);
                IntPtr priKeyPwdPtr = Marshal.AllocHGlobal(priKeyPwd.Length);
                Marshal.Copy(priKeyPwd, 0, priKeyPwdPtr, priKeyPwd.Length);
                
                // forceSha256 is passed to the native create call unchanged; the default is false.
                ret = ((DllDelegate.RsaCreateSigner)Marshal.GetDelegateForFunctionPointer(_interface.RsaCreateSigner, typeof(DllDelegate.RsaCreateSigner))).Invoke(ref _evp, priKeyPtr, priKeyPwdPtr, (uint)priKeyPwd.Length, forceSha256);
                Marshal.FreeHGlobal(priKeyPtr);
                Marshal.FreeHGlobal(priKeyPwdPtr);
                _mutex.ReleaseMutex();
            }
            return ret;
        }

        /// <summary>
        /// Creates a verify context from a public key; pair it with Verify, not with Sign.
        /// </summary>
        public RESULT InitVerifier(string pubKey, bool forceSha256 = false)
        {
            if (!IsModuleValid()) { return RESULT.ERROR_DLL; }
            if (_evp != IntPtr.Zero) { return RESULT.ERROR_INITIALIZED; }
            RESULT ret = RESULT.ERROR;
            if (_mutex.WaitOne(TIMEOUT_WAIT_MUTEX))
            {
                IntPtr pubKeyPtr = Marshal.StringToHGlobalAnsi(pubKey);
                ret = ((DllDelegate.RsaCreateVerifier)Marshal.GetDelegateForFunctionPointer(_interface.RsaCreateVerifier, typeof(DllDelegate.RsaCreateVerifier))).Invoke(ref _evp, pubKeyPtr, forceSha256);
                Marshal.FreeHGlobal(pubKeyPtr);
                _mutex.ReleaseMutex();
            }
            return ret;
        }

        /// <summary>
        /// Signs data with the context from InitSigner and returns the signature length; the
        /// signature bytes are read with Output, as in Encrypt.
        /// </summary>
        public RESULT Sign(byte[] data, out uint outputLen)
        {
            outputLen = 0;
            if (!IsModuleValid()) { return RESULT.ERROR_DLL; }
            RESULT ret = RESULT.ERROR;
            if (_mutex.WaitOne(TIMEOUT_WAIT_MUTEX))
            {
                IntPtr inputPtr = Marshal.AllocHGlobal(data.Length);
                Marshal.Copy(data, 0, inputPtr, data.Length);
                IntPtr outputLenPtr = Marshal.AllocHGlobal(4);
                ret = ((DllDelegate.RsaSign)Marshal.GetDelegateForFunctionPointer(_interface.RsaSign, typeof(DllDelegate.RsaSign)))
                    .Invoke(_evp, inputPtr, (uint)data.Length, outputLenPtr);
                if (ret == RESULT.SUCCESSED)
                {
                    outputLen = (uint)Marshal.ReadInt32(outputLenPtr);
                }
                Marshal.FreeHGlobal(inputPtr);
                Marshal.FreeHGlobal(outputLenPtr);
                _mutex.ReleaseMutex();
            }
            return ret;
        }

        /// <summary>
        /// The verification outcome is the returned RESULT alone; no output length is produced and
        /// no Output call follows.
        /// </summary>
        public RESULT Verify(byte[] signData, byte[] data)
        {
            if (!IsModuleValid()) { return RESULT.ERROR_DLL; }

            RESULT ret = RESULT.ERROR;
            if (_mutex.WaitOne(TIMEOUT_WAIT_MUTEX))
            {
                IntPtr signPtr = Marshal.AllocHGlobal(signData.Length);
                Marshal.Copy(signData, 0, signPtr, signData.Length);
                IntPtr inputPtr = Marshal.AllocHGlobal(data.Length);
                Marshal.Copy(data, 0, inputPtr, data.Length);

                // The signature and the data are passed as separate pointer and length pairs.
                ret = ((DllDelegate.RsaVerify)Marshal.GetDelegateForFunctionPointer(_interface.RsaVerify, typeof(DllDelegate.RsaVerify)))
                    .Invoke(_evp, signPtr, (uint)signData.Length, inputPtr, (uint)data.Length);
                Marshal.FreeHGlobal(signPtr);
                Marshal.FreeHGlobal(inputPtr);
                _mutex.ReleaseMutex();
            }
            return ret;
        }

        /// <summary>
        /// Copies the pending result of the last Encrypt, Decrypt or Sign into buffer.
        /// buffer.Length is sent as the capacity, so size it to the reported outputLen.
        /// </summary>
        public RESULT Output(ref byte[] buffer)
        {
            if (!IsModuleValid()) { return RESULT.ERROR_DLL; }

            RESULT ret = RESULT.ERROR;
            if (_mutex.WaitOne(TIMEOUT_WAIT_MUTEX))
            {
                IntPtr outputPtr = Marshal.AllocHGlobal(buffer.Length);

                ret = ((DllDelegate.RsaOutput)Marshal.GetDelegateForFunctionPointer(_interface.RsaOutput, typeof(DllDelegate.RsaOutput)))
                    .Invoke(_evp, outputPtr, (uint)buffer.Length);
                // The copy back covers the whole buffer and runs whatever ret is.
                Marshal.Copy(outputPtr, buffer, 0, buffer.Length);
                Marshal.FreeHGlobal(outputPtr);
                _mutex.ReleaseMutex();
            }
            return ret;
        }
        #endregion
    }

    /// <summary>
    /// Same locking and single-context pattern as SREvpRsa, applied to a cipher context: Init, then
    /// Update with input, Final for the output length, then Output.
    /// </summary>
    public class SREvpCipher : JalbeLioBase
    {
        /// <summary>
        /// Cipher context handle with the same zero-means-empty rule as in SREvpRsa.
        /// </summary>
        private IntPtr _evp = IntPtr.Zero;

        public SREvpCipher()
            : base(false, String.Empty)
        {
            LoadModule();
        }

        #region Virtual Functions

        public override void Dispose()
        {

            // As in the RSA class, a mutex timeout skips both the release and base.Dispose.
            if (_mutex.WaitOne(TIMEOUT_WAIT_MUTEX))
            {
                if (_evp != IntPtr.Zero)
                {
                    if (_interface.CipherRelease != IntPtr.Zero)
                    {
                        ((DllDelegate.CipherRelease)Marshal.GetDelegateForFunctionPointer(_interface.CipherRelease, typeof(DllDelegate.CipherRelease))).Invoke(_evp);
                        _evp = IntPtr.Zero;
                    }
                }
                base.Dispose();
                _mutex.ReleaseMutex();
            }
        }

        #endregion

        #region Helper Functions
        /// <summary>
        /// Queries key, IV and block lengths for a parameter set without touching _evp, so it works
        /// before Init. All three outputs stay 0 unless the call succeeds.
        /// </summary>
        public RESULT GetInfo(EvpCipherParam param, out uint keyLen, out uint ivLen, out uint blockLen)
        {
            keyLen = 0;
            ivLen = 0;
            blockLen = 0;
            RESULT ret = RESULT.ERROR;
            if (_mutex.WaitOne(TIMEOUT_WAIT_MUTEX))
            {
                // Unlike the other methods, the module check runs inside the lock, so an invalid
                // module still waits for the mutex and returns ERROR.
                if (IsModuleValid())
                {
                    // GenGlobalPtr yields unmanaged memory that this method frees with FreeHGlobal
                    // after the call.
                    IntPtr paramPtr = param.GenGlobalPtr();
                    IntPtr keyLenPtr = Marshal.AllocHGlobal(4);
                    IntPtr ivLenPtr = Marshal.AllocHGlobal(4);
                    IntPtr blockLenPtr = Marshal.AllocHGlobal(4);
                    ret = ((DllDelegate.CipherGetInfo)Marshal.GetDelegateForFunctionPointer(_interface.CipherGetInfo, typeof(DllDelegate.CipherGetInfo))).Invoke(paramPtr, keyLenPtr, ivLenPtr, blockLenPtr);
                    if (ret == RESULT.SUCCESSED)
                    {
                        keyLen = (uint)Marshal.ReadInt32(keyLenPtr);
                        ivLen = (uint)Marshal.ReadInt32(ivLenPtr);
                        blockLen = (uint)Marshal.ReadInt32(blockLenPtr);
                    }
                    Marshal.FreeHGlobal(paramPtr);
                    Marshal.FreeHGlobal(keyLenPtr);
                    Marshal.FreeHGlobal(ivLenPtr);
                    Marshal.FreeHGlobal(blockLenPtr);
                }
                _mutex.ReleaseMutex();
            }
            return ret;
        }

        public RESULT Init(EvpCipherParam param)
        {
            if (!IsModuleValid()) { return RESULT.ERROR_DLL; }
            if (_evp != IntPtr.Zero) { return RESULT.ERROR_INITIALIZED; }

            RESULT ret = RESULT.ERROR;
            if (_mutex.WaitOne(TIMEOUT_WAIT_MUTEX))
            {
                // The parameter block lives only for the create call and is freed right after it.
                IntPtr paramPtr = param.GenGlobalPtr();
                ret = ((DllDelegate.CipherCreate)Marshal.GetDelegateForFunctionPointer(_interface.CipherCreate, typeof(DllDelegate.CipherCreate))).Invoke(ref _evp, paramPtr);
                Marshal.FreeHGlobal(paramPtr);
                _mutex.ReleaseMutex();
            }

            return ret;
        }

        /// <summary>
        /// Passes one input chunk to the context and returns only a status; no output length is
        /// reported here.
        /// </summary>
        public RESULT Update(byte[] data)
        {
            if (!IsModuleValid()) { return RESULT.ERROR_DLL; }
            RESULT ret = RESULT.ERROR;
            if (_mutex.WaitOne(TIMEOUT_WAIT_MUTEX))
            {
                IntPtr inputPtr = Marshal.AllocHGlobal(data.Length);
                Marshal.Copy(data, 0, inputPtr, data.Length);
                ret = ((DllDelegate.CipherUpdate)Marshal.GetDelegateForFunctionPointer(_interface.CipherUpdate, typeof(DllDelegate.CipherUpdate)))
                    .Invoke(_evp, inputPtr, (uint)data.Length);
                Marshal.FreeHGlobal(inputPtr);
                _mutex.ReleaseMutex();
            }
            return ret;
        }

        /// <summary>
        /// Reports the output length to fetch with Output; outputLen stays 0 on timeout or failure.
        /// </summary>
        public RESULT Final(out uint outputLen)
        {
            outputLen = 0;
            if (!IsModuleValid()) { return RESULT.ERROR_DLL; }

            RESULT ret = RESULT.ERROR;
            if (_mutex.WaitOne(TIMEOUT_WAIT_MUTEX))
            {
                IntPtr outputLenPtr = Marshal.AllocHGlobal(4);
                ret = ((DllDelegate.CipherFinal)Marshal.GetDelegateForFunctionPointer(_interface.CipherFinal, typeof(DllDelegate.CipherFinal)))
                    .Invoke(_evp, outputLenPtr);
                if (ret == RESULT.SUCCESSED)
                {
                    outputLen = (uint)Marshal.ReadInt32(outputLenPtr);
                }
                Marshal.FreeHGlobal(outputLenPtr);
                _mutex.ReleaseMutex();
            }
            return ret;
        }

        /// <summary>
        /// Same two-step read as the RSA Output: size buffer from Final's outputLen, because the
        /// full buffer length is copied back.
        /// </summary>
        public RESULT Output(ref byte[] buffer)
        {
            if (!IsModuleValid()) { return RESULT.ERROR_DLL; }

            RESULT ret = RESULT.ERROR;
            if (_mutex.WaitOne(TIMEOUT_WAIT_MUTEX))
            {
                IntPtr outputPtr = Marshal.AllocHGlobal(buffer.Length);

                ret = ((DllDelegate.CipherOutput)Marshal.GetDelegateForFunctionPointer(_interface.CipherOutput, typeof(DllDelegate.CipherOutput)))
                    .Invoke(_evp, outputPtr, (uint)buffer.Length);
                Marshal.Copy(outputPtr, buffer, 0, buffer.Length);
                Marshal.FreeHGlobal(outputPtr);
                _mutex.ReleaseMutex();
            }
            return ret;
        }
        #endregion
    }

}
