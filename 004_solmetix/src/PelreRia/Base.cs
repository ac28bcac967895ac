/*
 * Loads the native audio module's function table and creates one native object: a capture source,
 * a player or a device notifier, chosen by the TYPE the derived class passes in. Native events
 * come back through static handlers. Each handler receives an IntPtr made from a GCHandle to this
 * object, recovers the instance and forwards the event to the managed callbacks saved by the
 * constructor. Every wrapper call first checks IsModuleValid and returns ERROR_DLL when it fails.
 * Dispose must run to release the native object, the interface and the GCHandle, which otherwise
 * keeps this object reachable.
 */
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Runtime.Versioning;

namespace PelreRia
{
    // 统一的回调事件接口
    unsafe internal class Base : IDisposable
    {

        // 声明事件回调 
        #region  代理
        DllDelegate.CallbackStateChanged _cbStateChangedInstance = new DllDelegate.CallbackStateChanged(HandleStateChanged);
        /// <summary>
        /// These delegate instances, like the one above, are held in fields so they stay reachable
        /// as long as this object does, since the native side is handed only function pointers to
        /// them.
        /// </summary>
        DllDelegate.CallbackDeviceAdded _cbDeviceAddedInstance = new DllDelegate.CallbackDeviceAdded(HandleDeviceAdded);
        DllDelegate.CallbackDeviceRemoved _cbDeviceRemovedInstance = new DllDelegate.CallbackDeviceRemoved(HandleDeviceRemoved);
        DllDelegate.CallbackDefaultDeviceChanged _cbDefaultDeviceChangedInstance = new DllDelegate.CallbackDefaultDeviceChanged(HandleDefaultDeviceChanged);
        DllDelegate.CallbackPropertyValueChanged _cbPropertyValueChangedInstance = new DllDelegate.CallbackPropertyValueChanged(HandlePropertyValueChanged);
        DllDelegate.CallbackEncodedData _cbEncodedDataInstance = new DllDelegate.CallbackEncodedData(HandleEncodedData);
        DllDelegate.CallbackDecodedData _cbDecodedDataInstance = new DllDelegate.CallbackDecodedData(HandleDecodedData);
        DllDelegate.CallbackError _cbErrorInstance = new DllDelegate.CallbackError(HandleError);
        DllDelegate.CallbackLog _cbLogInstance = new DllDelegate.CallbackLog(HandleLog);
        #endregion

        // 事件回调类型
        protected enum TYPE
        {
            /// <summary>
            /// Selects which native create, release and enumeration entries are used; Notifier has
            /// no enumeration branch, so EnumDevice returns ERROR_DLL for it.
            /// </summary>
            Source,
            Player,
            Notifier
        }

        // 本模块类型
        private TYPE _type;

        // 音频引擎句柄（dll中获得的句柄）
        private IntPtr _handle = IntPtr.Zero;

        // 对象指针（dll中获得的指针）
        protected IntPtr _object = IntPtr.Zero;

        // 接口方法
        protected DllInterface _interface;

        // 回调参数（c#指针封装）
        private GCHandle _callbackParam;

        // 回调函数保存，方便restart
        Action<DEVICE_STATUS_TYPE> _cbStateChanged;
        /// <summary>
        /// Any of these may be null: handlers check before invoking, and each derived constructor
        /// passes null for the callbacks its native object is not created with.
        /// </summary>
        Action<string> _cbDeviceAdded;
        Action<string> _cbDeviceRemoved;
        Action<DEVICE_DATAFLOW, DEVICE_ROLE, string> _cbDefaultDeviceChanged;
        Action<PropertyKey> _cbPropertyValueChanged;
        Action<IntPtr, uint, Int64, Int64> _cbEncodedData;
        Action<IntPtr, uint> _cbDecodedData;
        Action<RESULT> _cbError;
        Action<string> _cbLog;

        #region InterFace

        /// <summary>
        /// Resolved by export name when first called; if the DLL cannot be loaded the call throws
        /// DllNotFoundException, which the constructor catches.
        /// </summary>
        [DllImport("PelreRiaCtrl.dll", EntryPoint = "SracGetInterface")]
        static extern private IntPtr DllGetInterface();

        /// <summary>
        /// Each static handler turns param, the IntPtr form of the GCHandle allocated in the
        /// constructor, back into the owning instance and forwards only if the saved callback is
        /// non-null.
        /// </summary>
        static private void HandleStateChanged(DEVICE_STATUS_TYPE newState, IntPtr param)
        {
            Base audioEngine = GCHandle.FromIntPtr(param).Target as Base;
            if (audioEngine._cbStateChanged != null)
            {
                audioEngine._cbStateChanged.Invoke(newState);
            }
        }

        static private void HandleDeviceAdded(IntPtr deviceId, IntPtr param)
        {
            Base audioEngine = GCHandle.FromIntPtr(param).Target as Base;
            if (audioEngine._cbDeviceAdded != null)
            {
                // The native id is read as a null-terminated ANSI string; a zero pointer yields
                // null.
                audioEngine._cbDeviceAdded.Invoke(Marshal.PtrToStringAnsi(deviceId));
            }
        }

        static private void HandleDeviceRemoved(IntPtr deviceId, IntPtr param)
        {
            Base audioEngine = GCHandle.FromIntPtr(param).Target as Base;
            if (audioEngine._cbDeviceRemoved != null)
            {
                audioEngine._cbDeviceRemoved.Invoke(Marshal.PtrToStringAnsi(deviceId));
            }
        }

        static private void HandleDefaultDeviceChanged(DEVICE_DATAFLOW dataFlow, DEVICE_ROLE role, IntPtr newDefaultDeviceId, IntPtr param)
        {
            Base audioEngine = GCHandle.FromIntPtr(param).Target as Base;
            if (audioEngine._cbDefaultDeviceChanged != null)
            {
                audioEngine._cbDefaultDeviceChanged.Invoke(dataFlow, role, Marshal.PtrToStringAnsi(newDefaultDeviceId));
            }
        }

        static private void HandlePropertyValueChanged(IntPtr key, IntPtr param)
        {
            Base audioEngine = GCHandle.FromIntPtr(param).Target as Base;
            if (audioEngine._cbPropertyValueChanged != null)
            {
                // The native key is copied into a managed PropertyKey value before the callback
                // sees it.
                audioEngine._cbPropertyValueChanged.Invoke(Marshal.PtrToStructure<PropertyKey>(key));
            }
        }

        static private void HandleEncodedData(IntPtr data, uint dateLen, Int64 llCaptStartTime, Int64 llEncodeStartTime, IntPtr param)
        {
            Base audioEngine = GCHandle.FromIntPtr(param).Target as Base;
            if (audioEngine._cbEncodedData != null)
            {
                // The data pointer is passed on unchanged, so the callback gets native memory
                // rather than a managed copy, together with the two timestamps.
                audioEngine._cbEncodedData.Invoke(data, dateLen, llCaptStartTime, llEncodeStartTime);
            }
        }

        static private void HandleDecodedData(IntPtr data, uint dateLen, IntPtr param)
        {
            Base audioEngine = GCHandle.FromIntPtr(param).Target as Base;
            if (audioEngine._cbDecodedData != null)
            {
                // As with encoded data, only the raw pointer and byte length are forwarded.
                audioEngine._cbDecodedData.Invoke(data, dateLen);
            }
        }

        static private void HandleError(RESULT result, IntPtr param)
        {
            Base audioEngine = GCHandle.FromIntPtr(param).Target as Base;
            if (audioEngine._cbError != null)
            {
                audioEngine._cbError.Invoke(result);
            }
        }

        static private void HandleLog(IntPtr msg, IntPtr param)
        {
            Base audioEngine = GCHandle.FromIntPtr(param).Target as Base;
            // Routed through DumpLog rather than the raw callback, so native messages get the
            // class-name prefix and a missing log callback is ignored there.
            audioEngine.DumpLog(Marshal.PtrToStringAnsi(msg));
        }
        #endregion


        // 构造函数
        protected Base(TYPE type,
                        Action<DEVICE_STATUS_TYPE> cbStateChanged,
                        Action<string> cbDeviceAdded, Action<string> cbDeviceRemoved,
                        Action<DEVICE_DATAFLOW, DEVICE_ROLE, string> cbDefaultDeviceChanged,
                        Action<PropertyKey> cbPropertyValueChanged,
                        Action<IntPtr, uint, Int64, Int64> cbEncodedData,
                        Action<IntPtr, uint> cbDecodedData,
                        Action<RESULT> cbError,
                        Action<string> cbLog)
        {
            // Callbacks are stored first so they are set before any native call that is given the
            // handlers.
            _type = type;
            _cbStateChanged = cbStateChanged;
            _cbDeviceAdded = cbDeviceAdded;
            _cbDeviceRemoved = cbDeviceRemoved;
            _cbDefaultDeviceChanged = cbDefaultDeviceChanged;
            _cbPropertyValueChanged = cbPropertyValueChanged;
            _cbEncodedData = cbEncodedData;
            _cbDecodedData = cbDecodedData;
            _cbError = cbError;
            _cbLog = cbLog;

            // Allocated before the native calls and freed only in Dispose; it keeps this object
            // from being collected, and its IntPtr lets the static handlers find it again.
            _callbackParam = GCHandle.Alloc(this);
            try
            {
                // 获取模块接口句柄
                _handle = DllGetInterface();
                // A zero handle leaves _interface null, so IsModuleValid stays false and every
                // wrapper call logs and returns ERROR_DLL.
                if (_handle != IntPtr.Zero)
                {
                    // The table at the handle is copied into the managed DllInterface; each later
                    // call converts one of its entries into a delegate.
                    _interface = Marshal.PtrToStructure<DllInterface>(_handle);
                    if (_type == TYPE.Source)
                    {
                        var createSource = Marshal.GetDelegateForFunctionPointer(_interface.SourceCreate, typeof(DllDelegate.SourceCreate)) as DllDelegate.SourceCreate;
                        // Source is given the encoded-data and error handlers; the created native
                        // object pointer is written into _object through ref.
                        createSource(ref _object,
                                _cbStateChangedInstance,
                                _cbDeviceAddedInstance, _cbDeviceRemovedInstance,
                                _cbDefaultDeviceChangedInstance,
                                _cbPropertyValueChangedInstance,
                                _cbEncodedDataInstance,
                                _cbErrorInstance, _cbLogInstance,
                                (IntPtr)_callbackParam);
                    }
                    else if (_type == TYPE.Player)
                    {
                        var createPlayer = Marshal.GetDelegateForFunctionPointer(_interface.PlayerCreate, typeof(DllDelegate.PlayerCreate)) as DllDelegate.PlayerCreate;
                        // Player is given the decoded-data handler in place of the encoded-data
                        // and error ones.
                        createPlayer(ref _object,
                                _cbStateChangedInstance,
                                _cbDeviceAddedInstance, _cbDeviceRemovedInstance,
                                _cbDefaultDeviceChangedInstance,
                                _cbPropertyValueChangedInstance,
                                _cbDecodedDataInstance,
                                _cbLogInstance,
                                (IntPtr)_callbackParam);
                    }
                    else if (_type == TYPE.Notifier)
                    {
                        var createNotifier = Marshal.GetDelegateForFunctionPointer(_interface.NotifierCreate, typeof(DllDelegate.NotifierCreate)) as DllDelegate.NotifierCreate;
                        // Notifier gets only the device-list and log handlers, so state, property
                        // and data callbacks are never wired for it.
                        createNotifier(ref _object,
                                _cbDeviceAddedInstance, _cbDeviceRemovedInstance,
                                _cbDefaultDeviceChangedInstance,
                                _cbLogInstance,
                                (IntPtr)_callbackParam);
                    }

                    DumpLog("dll", "module loaded");
                }
                else
                {
                    DumpLog("dll", "module interface not found");
                }
            }
            catch (DllNotFoundException)
            {
                // A missing DLL leaves the object in the same unloaded state as a zero handle
                // instead of failing construction.
                DumpLog("dll", "module not found");

            }
        }

        /// <summary>
        /// The native object is released before the interface because its release entry is read
        /// from _interface; setting _interface to null makes a second Dispose skip the native
        /// calls.
        /// </summary>
        public virtual void Dispose()
        {
            if (_interface != null)
            {
                // 释放对象
                if (_type == TYPE.Source)
                {
                    if (_object != IntPtr.Zero && _interface.SourceRelease != IntPtr.Zero)
                    {
                        var func = Marshal.GetDelegateForFunctionPointer(_interface.SourceRelease, typeof(DllDelegate.SourceRelease)) as DllDelegate.SourceRelease;
                        func(_object);
                    }
                }
                else if (_type == TYPE.Player)
                {
                    if (_object != IntPtr.Zero && _interface.PlayerRelease != IntPtr.Zero)
                    {
                        var func = Marshal.GetDelegateForFunctionPointer(_interface.PlayerRelease, typeof(DllDelegate.PlayerRelease)) as DllDelegate.PlayerRelease;
                        func(_object);
                    }
                }
                else if (_type == TYPE.Notifier)
                {
                    if (_object != IntPtr.Zero && _interface.NotifierRelease != IntPtr.Zero)
                    {
                        var func = Marshal.GetDelegateForFunctionPointer(_interface.NotifierRelease, typeof(DllDelegate.NotifierRelease)) as DllDelegate.NotifierRelease;
                        func(_object);
                    }
                }

                // 释放模块
                if (_interface.ReleaseInterface != IntPtr.Zero)
                {
                    var func = Marshal.GetDelegateForFunctionPointer(_interface.ReleaseInterface, typeof(DllDelegate.ReleaseInterface)) as DllDelegate.ReleaseInterface;
                    func(_handle);
                    _handle = IntPtr.Zero;
                }
                _interface = null;
            }

            // IsAllocated keeps the handle from being freed twice when Dispose runs again.
            if (_callbackParam.IsAllocated)
            {
                _callbackParam.Free();
            }
        }

        /// <summary>
        /// A message already starting with '[' is joined without a space: "[x] hi" from a Source
        /// becomes "[PelreRia.Source][x] hi", while "hi" becomes "[PelreRia.Source] hi".
        /// </summary>
        protected void DumpLog(string msg)
        {
            if (_cbLog != null)
            {
                if (!string.IsNullOrEmpty(msg) && msg[0] == '[')
                {
                    _cbLog.Invoke($"[{GetType().FullName}]{msg}");
                }
                else
                {
                    _cbLog.Invoke($"[{GetType().FullName}] {msg}");
                }
            }
        }

        /// <summary>
        /// With tag "dll" and msg "module loaded", a Player logs "[PelreRia.Player][dll] module
        /// loaded".
        /// </summary>
        protected void DumpLog(string tag, string msg)
        {
            if (_cbLog != null)
            {
                _cbLog.Invoke($"[{GetType().FullName}][{tag}] {msg}");
            }
        }

        /// <summary>
        /// True only once a non-zero interface handle was obtained and its table read; it turns
        /// false after Dispose clears _interface.
        /// </summary>
        protected bool IsModuleValid()
        {
            return _handle != IntPtr.Zero && _interface != null;
        }

        // source/player 通用函数
        public RESULT EnumDevice(List<AudioDeviceInfo> listAudioDeviceInfo)
        {
            // ERROR_DLL is also returned for a null list, a Notifier or a missing enumeration
            // entry, since none of those paths assigns rt.
            RESULT rt = RESULT.ERROR_DLL;

            if (!IsModuleValid())
            {
                DumpLog("module has not been loaded.");
            }
            else if (listAudioDeviceInfo != null)
            {
                // Cleared before any native call, so on any later failure the list comes back
                // empty.
                listAudioDeviceInfo.Clear();
                if (_type == TYPE.Source)
                {
                    DllDelegate.SourceEnumDevice func = null;
                    if (_interface != null && _interface.SourceEnumDevice != IntPtr.Zero)
                    {
                        func = Marshal.GetDelegateForFunctionPointer(_interface.SourceEnumDevice, typeof(DllDelegate.SourceEnumDevice)) as DllDelegate.SourceEnumDevice;
                    }
                    if (func != null)
                    {
                        // 先查询设备数量，再分配内存
                        uint count = 0;
                        // The first call passes no buffer to learn the count. The code goes on
                        // only when the module answers ERROR_MORE_DATA with a non-zero count; any
                        // other result is returned as is.
                        rt = func(_object, 1, IntPtr.Zero, ref count);
                        if (rt == RESULT.ERROR_MORE_DATA && count != 0)
                        {
                            // Example: with 3 devices and a 100-byte AudioDeviceInfo this
                            // allocates 300 bytes, and entry i is read at offset i*100.
                            IntPtr containerPtr = Marshal.AllocHGlobal((int)count * Marshal.SizeOf(typeof(AudioDeviceInfo)));
                            // count is passed by ref again, and the loop below uses the value this
                            // second call leaves in it.
                            rt = func(_object, 1, containerPtr, ref count);
                            if (rt == RESULT.SUCCESS)
                            {
                                for (int i = 0; i < count; ++i)
                                {
                                    IntPtr ptr = new IntPtr(containerPtr.ToInt64() + (i * Marshal.SizeOf(typeof(AudioDeviceInfo))));
                                    listAudioDeviceInfo.Add(Marshal.PtrToStructure<AudioDeviceInfo>(ptr));
                                }
                            }
                            // Freed whether or not the second call succeeded; successful entries
                            // were already copied into managed values by PtrToStructure.
                            Marshal.FreeHGlobal(containerPtr);
                        }
                    }
                }
                else if (_type == TYPE.Player)
                {
                    // Same two-call pattern as the Source branch, using the player's enumeration
                    // entry.
                    DllDelegate.PlayerEnumDevice func = null;
                    if (_interface != null && _interface.PlayerEnumDevice != IntPtr.Zero)
                    {
                        func = Marshal.GetDelegateForFunctionPointer(_interface.PlayerEnumDevice, typeof(DllDelegate.PlayerEnumDevice)) as DllDelegate.PlayerEnumDevice;
                    }
                    if (func != null)
                    {
                        // 先查询设备数量，再分配内存
                        uint count = 0;
                        rt = func(_object, 1, IntPtr.Zero, ref count);
                        if (rt == RESULT.ERROR_MORE_DATA && count != 0)
                        {
                            IntPtr containerPtr = Marshal.AllocHGlobal((int)count * Marshal.SizeOf(typeof(AudioDeviceInfo)));
                            rt = func(_object, 1, containerPtr, ref count);
                            if (rt == RESULT.SUCCESS)
                            {
                                for (int i = 0; i < count; ++i)
                                {
                                    IntPtr ptr = new IntPtr(containerPtr.ToInt64() + (i * Marshal.SizeOf(typeof(AudioDeviceInfo))));
                                    listAudioDeviceInfo.Add(Marshal.PtrToStructure<AudioDeviceInfo>(ptr));
                                }
                            }
                            Marshal.FreeHGlobal(containerPtr);
                        }
                    }
                }
            }

            return rt;
        }
    }

}
