/*
 * Wraps a native console-rendering library reached through one exported entry point that returns a
 * table of function pointers. The constructor copies that table into a managed DllInterface. Init
 * then creates one native controller, handing it three static callback delegates plus a GCHandle
 * to this object, so each callback can find the instance and forward to the caller's actions.
 * Later operations first check that the table loaded and the controller exists, then call the
 * matching function pointer while holding _mutex, so calls from different threads reach the
 * controller one at a time. Dispose releases the controller, then the table, then the handles.
 */
using System;
using System.Drawing;
using System.Runtime.InteropServices;
using System.Threading;

namespace SRConsoleRenderer
{
    public class ConsoleRenderer : IDisposable
    {
        #region dll import

        /// <summary>
        /// Returns a pointer to the native function table, or zero when none is available. A
        /// missing DLL surfaces as DllNotFoundException on the first call, which the constructor
        /// catches.
        /// </summary>
        [DllImport("SRConsoleRendererCtrl.dll", EntryPoint = "SrcrcGetInterface")]
        static extern IntPtr DllGetInterface();

        #endregion dll import

        #region dll callback API

        /// <summary>
        /// Native code passes back the value given as the last Create argument. GCHandle.FromIntPtr
        /// turns it back into the owning ConsoleRenderer, and the call is dropped when no scroll
        /// handler was supplied.
        /// </summary>
        static private void HandleUpdateScrollRange(ushort currentPos, ushort maxPos, IntPtr param)
        {
            ConsoleRenderer o = GCHandle.FromIntPtr(param).Target as ConsoleRenderer;
            if (o != null && o._cbUpdateScrollRange != null)
            {
                o._cbUpdateScrollRange(currentPos, maxPos);
            }
        }

        /// <summary>
        /// Forwards the native pointer and byte length unchanged. Nothing here copies the data, so
        /// the handler receives the raw pointer.
        /// </summary>
        static private void HandleCopy(IntPtr data, uint len, IntPtr param)
        {
            ConsoleRenderer o = GCHandle.FromIntPtr(param).Target as ConsoleRenderer;
            if (o != null && o._cbCopy != null)
            {
                o._cbCopy(data, len);
            }
        }

        /// <summary>
        /// Converts the native ANSI text to a string and routes it through DumpLog, so it gets the
        /// same prefix as managed messages.
        /// </summary>
        static private void HandleLog(LOG_LEVEL level, IntPtr msg, IntPtr param)
        {
            ConsoleRenderer o = GCHandle.FromIntPtr(param).Target as ConsoleRenderer;
            if (o != null)
            {
                o.DumpLog(level,
#pragma warning disable CS8604 // Possible null reference argument.
                          Marshal.PtrToStringAnsi(msg));
#pragma warning restore CS8604 // Possible null reference argument.
            }
        }

        #endregion dll callback API

        /// <summary>
        /// Raw table pointer from DllGetInterface. It is also the argument handed to
        /// ReleaseInterface in Dispose.
        /// </summary>
        private IntPtr _handle = IntPtr.Zero; // DLL interface
        /// <summary>
        /// Managed copy of the native function table. It is null when loading failed and after
        /// Dispose.
        /// </summary>
        protected DllInterface? _interface = null; // DLL interface
        protected GCHandle _module = default;
        /// <summary>
        /// Native controller created by Init, where zero means not initialized. Every operation
        /// except Init refuses to run while it is zero.
        /// </summary>
        private IntPtr _ctrl = IntPtr.Zero; // ConsoleRenderer controller
        /// <summary>
        /// Serializes the calls that touch _ctrl: Init, the operations and the size queries all
        /// wait on it.
        /// </summary>
        protected Mutex _mutex = new Mutex();
        /// <summary>
        /// Normal GCHandle to this object, allocated in the constructor. Its IntPtr form is the
        /// param every native callback receives.
        /// </summary>
        protected GCHandle _callbackParam = default; // customized parameter for callback function, ConsoleRednerer itself

        // for dll callback
        protected Action<UInt16, UInt16>? _cbUpdateScrollRange = null;
        /// <summary>
        /// Caller-supplied handlers, set once in the constructor. Any of them may be null, and a
        /// null handler makes the matching native callback do nothing.
        /// </summary>
        protected Action<IntPtr, UInt32>? _cbCopy = null;
        private Action<LOG_LEVEL, string>? _cbLog = null;

        /// <summary>
        /// The delegates passed to native code are kept in fields so they stay reachable for the
        /// life of this object. A delegate with no managed reference could be collected while
        /// native code still holds its function pointer.
        /// </summary>
        private DllDelegate.CallbackUpdateScrollRange _cbUpdateScrollRangeInstance = new DllDelegate.CallbackUpdateScrollRange(HandleUpdateScrollRange);
        private DllDelegate.CallbackCopy _cbCopyInstance = new DllDelegate.CallbackCopy(HandleCopy);
        private DllDelegate.CallbackLog _cbLogInstance = new DllDelegate.CallbackLog(HandleLog);

        public ConsoleRenderer(
            Action<UInt16, UInt16>? cbUpdateScrollRange,
            Action<IntPtr, UInt32>? cbCopy,
            Action<LOG_LEVEL, string>? cbLog
        )
        {
            _cbUpdateScrollRange = cbUpdateScrollRange;
            _cbCopy = cbCopy;
            _cbLog = cbLog;
            // Allocated before loading so Init can pass it. Because it is a normal handle, it also
            // keeps this object alive until Dispose frees it.
            _callbackParam = GCHandle.Alloc(this);

            try
            {
                _handle = DllGetInterface();
                if (_handle != IntPtr.Zero)
                {
                    // PtrToStructure copies the native table into a managed object. Every later
                    // call converts the function pointers inside it with
                    // GetDelegateForFunctionPointer.
                    _interface = (DllInterface?)Marshal.PtrToStructure(_handle, typeof(DllInterface));
                    _module = GCHandle.Alloc(_interface);
                    DumpLog(LOG_LEVEL.ERROR, "dll", "module loaded");
                }
                else
                {
                    DumpLog(LOG_LEVEL.ERROR, "dll", "module interface not found");
                }
            }
            catch (DllNotFoundException)
            {
                DumpLog(LOG_LEVEL.ERROR, "dll", "module not found");
            }
        }

        /// <summary>
        /// Releases in dependency order: the controller through the table's Release entry, then the
        /// table itself, then the handles. The callback handle is freed last because native
        /// callbacks carry it as their param until the controller is gone. Setting _interface to
        /// null makes IsModuleValid fail, so later calls return ERROR_DLL.
        /// </summary>
        public virtual void Dispose()
        {
            if (_interface != null)
            {
                if (_ctrl != IntPtr.Zero && _interface.Release != IntPtr.Zero)
                {
                    Marshal.GetDelegateForFunctionPointer<DllDelegate.Release>(_interface.Release)(_ctrl);
                    _ctrl = IntPtr.Zero;
                }

                if (_interface.ReleaseInterface != IntPtr.Zero)
                {
                    Marshal.GetDelegateForFunctionPointer<DllDelegate.ReleaseInterface>(_interface.ReleaseInterface)(_handle);
                    _handle = IntPtr.Zero;
                }
                _interface = null;

                if (_module.IsAllocated)
                {
                    _module.Free();
                }
            }

            if (_callbackParam.IsAllocated)
            {
                _callbackParam.Free();
            }

            _mutex.Dispose();
        }

        /// <summary>
        /// A message that already starts with a tag is joined without a space: "[x] y" becomes
        /// "[SRCRC][x] y", while "y" becomes "[SRCRC] y".
        /// </summary>
        protected void DumpLog(LOG_LEVEL level, string msg)
        {
            if (_cbLog != null)
            {
                if (msg.Length > 0 && msg[0] == '[')
                {
                    _cbLog(level, String.Format("[SRCRC]" + msg));
                }
                else
                {
                    _cbLog(level, String.Format("[SRCRC] " + msg));
                }
            }
        }

        /// <summary>
        /// Builds "[SRCRC][tag] msg". For example, tag "dll" and msg "module loaded" give
        /// "[SRCRC][dll] module loaded".
        /// </summary>
        protected void DumpLog(LOG_LEVEL level, string tag, string msg)
        {
            if (_cbLog != null)
            {
                _cbLog(level, String.Format("[SRCRC][" + tag + "] " + msg));
            }
        }

        /// <summary>
        /// Returns false if the library or its table never loaded, or after Dispose has cleared
        /// _interface.
        /// </summary>
        protected bool IsModuleValid()
        {
            return _handle != IntPtr.Zero && _interface != null;
        }

        /// <summary>
        /// Creates the single native controller. A second call while one exists returns
        /// ERROR_INITIALIZED and leaves the existing controller alone.
        /// </summary>
        public RESULT Init(
            InitParam param
        )
        {
            if (IsModuleValid() == false)
            {
                return RESULT.ERROR_DLL;
            }

            RESULT ret = RESULT.ERROR;

            _mutex.WaitOne();
            if (_ctrl != IntPtr.Zero)
            {
                ret = RESULT.ERROR_INITIALIZED;
            }
            else
            {
                // The marshaled parameter block lives in unmanaged memory only for the Create call
                // and is freed right after it, whatever Create returns.
                System.IntPtr init = param.GenGlobalPtr();
                ret = Marshal.GetDelegateForFunctionPointer<DllDelegate.Create>(_interface.Create)(
                        ref _ctrl,
                        init,
                        _cbUpdateScrollRangeInstance,
                        _cbCopyInstance,
                        _cbLogInstance,
                        GCHandle.ToIntPtr(_callbackParam)
                      );
                Marshal.FreeHGlobal(init);
            }
            _mutex.ReleaseMutex();

            return ret;
        }

        /// <summary>
        /// Sends the smaller of data.Length and dataLen bytes. With a 100-byte array and dataLen
        /// 150, 100 bytes are copied into unmanaged memory, passed to native Write, then freed.
        /// </summary>
        public RESULT Write(
            byte[] data,
            int dataLen
        )
        {
            if (IsModuleValid() == false)
            {
                return RESULT.ERROR_DLL;
            }

            RESULT ret = RESULT.ERROR;

            _mutex.WaitOne();
            if (_ctrl == IntPtr.Zero)
            {
                ret = RESULT.ERROR_NOT_INIT;
            }
            else
            {
                System.IntPtr b = System.Runtime.InteropServices.Marshal.AllocHGlobal(System.Math.Min(data.Length, dataLen));
                System.Runtime.InteropServices.Marshal.Copy(data, 0, b, System.Math.Min(data.Length, dataLen));
                ret = Marshal.GetDelegateForFunctionPointer<DllDelegate.Write>(_interface.Write)(
                        _ctrl,
                        b,
                        (uint)System.Math.Min(data.Length, dataLen)
                      );
                Marshal.FreeHGlobal(b);
            }
            _mutex.ReleaseMutex();

            return ret;
        }

        public RESULT SetCursor(
            CURSOR type
        )
        {
            if (IsModuleValid() == false)
            {
                return RESULT.ERROR_DLL;
            }

            RESULT ret = RESULT.ERROR;

            _mutex.WaitOne();
            if (_ctrl == IntPtr.Zero)
            {
                ret = RESULT.ERROR_NOT_INIT;
            }
            else
            {
                ret = Marshal.GetDelegateForFunctionPointer<DllDelegate.SetCursor>(_interface.SetCursor)(
                        _ctrl,
                        type
                      );
            }
            _mutex.ReleaseMutex();

            return ret;
        }

        public RESULT ChangeColor(
            COLOR type,
            Color color
        )
        {
            if (IsModuleValid() == false)
            {
                return RESULT.ERROR_DLL;
            }

            RESULT ret = RESULT.ERROR;

            _mutex.WaitOne();
            if (_ctrl == IntPtr.Zero)
            {
                ret = RESULT.ERROR_NOT_INIT;
            }
            else
            {
                DllDelegate.ChangeColor f = Marshal.GetDelegateForFunctionPointer<DllDelegate.ChangeColor>(_interface.ChangeColor);
                // Packs the color with alpha in the top byte, then blue, green, and red in the
                // lowest byte. A=255, R=0x12, G=0x34, B=0x56 gives 0xFF563412.
                uint R = (uint)color.A << 24;
                R += (uint)color.B << 16;
                R += (uint)color.G << 8;
                R += (uint)color.R;
                ret = f(
                        _ctrl,
                        type,
                        R
                      );
            }
            _mutex.ReleaseMutex();

            return ret;
        }

        /// <summary>
        /// stop is passed by reference through a pinned pointer, so the native Scroll can both read
        /// and write the caller's variable.
        /// </summary>
        public RESULT Scroll(
            UInt16 pos,
            ref UInt32 stop
        )
        {
            if (IsModuleValid() == false)
            {
                return RESULT.ERROR_DLL;
            }

            RESULT ret = RESULT.ERROR;

            _mutex.WaitOne();
            if (_ctrl == IntPtr.Zero)
            {
                ret = RESULT.ERROR_NOT_INIT;
            }
            else
            {
                DllDelegate.Scroll f = Marshal.GetDelegateForFunctionPointer<DllDelegate.Scroll>(_interface.Scroll);
                unsafe
                {
                    // fixed pins stop so its address cannot move while native code holds the
                    // pointer.
                    fixed (uint* stopPtr = &stop)
                    {
                        ret = f(
                              _ctrl,
                              pos,
                              stopPtr
                        );
                    }
                }
            }
            _mutex.ReleaseMutex();

            return ret;
        }

        public RESULT MouseCtrl(
            MOUSE_BUTTON type,
            bool isDown,
            uint posX,
            uint posY
        )
        {
            if (IsModuleValid() == false)
            {
                return RESULT.ERROR_DLL;
            }

            RESULT ret = RESULT.ERROR;

            _mutex.WaitOne();
            if (_ctrl == IntPtr.Zero)
            {
                ret = RESULT.ERROR_NOT_INIT;
            }
            else
            {
                ret = Marshal.GetDelegateForFunctionPointer<DllDelegate.MouseCtrl>(_interface.MouseCtrl)(
                        _ctrl,
                        type,
                        isDown,
                        posX,
                        posY
                      );
            }
            _mutex.ReleaseMutex();

            return ret;
        }

        public RESULT CopySelected()
        {
            if (IsModuleValid() == false)
            {
                return RESULT.ERROR_DLL;
            }

            RESULT ret = RESULT.ERROR;

            _mutex.WaitOne();
            if (_ctrl == IntPtr.Zero)
            {
                ret = RESULT.ERROR_NOT_INIT;
            }
            else
            {
                ret = Marshal.GetDelegateForFunctionPointer<DllDelegate.CopySelected>(_interface.CopySelected)(
                        _ctrl
                    );
            }
            _mutex.ReleaseMutex();

            return ret;
        }

        public RESULT UpdateSize()
        {
            if (IsModuleValid() == false)
            {
                return RESULT.ERROR_DLL;
            }

            RESULT ret = RESULT.ERROR;

            _mutex.WaitOne();
            if (_ctrl == IntPtr.Zero)
            {
                ret = RESULT.ERROR_NOT_INIT;
            }
            else
            {
                ret = Marshal.GetDelegateForFunctionPointer<DllDelegate.UpdateSize>(_interface.UpdateSize)(
                        _ctrl
                      );
            }
            _mutex.ReleaseMutex();

            return ret;
        }

        /// <summary>
        /// Uses a two-call size query. The first call passes no buffer and a length of zero, and
        /// ERROR_MORE_DATA means len now holds the required size in characters. A buffer of that
        /// size is then filled by the second call and read back as UTF-16. On any other first
        /// result, str stays empty and that result is returned.
        /// </summary>
        public RESULT Dump(
            ref string str,
            ref UInt32 stop
        )
        {
            if (IsModuleValid() == false)
            {
                return RESULT.ERROR_DLL;
            }

            RESULT ret = RESULT.ERROR;

            _mutex.WaitOne();
            if (_ctrl == IntPtr.Zero)
            {
                ret = RESULT.ERROR_NOT_INIT;
            }
            else
            {
                str = "";
                DllDelegate.Dump f = Marshal.GetDelegateForFunctionPointer<DllDelegate.Dump>(_interface.Dump);
                unsafe
                {
                    UInt32 len = 0;
                    fixed (UInt32* stopPtr = &stop)
                    {
                        ret = f(
                          _ctrl,
                          IntPtr.Zero,
                          0,
                          ref len,
                          stopPtr
                        );
                    }
                    if (ret == RESULT.ERROR_MORE_DATA)
                    {
                        // len counts characters, so the byte size is len times sizeof(char), which
                        // is 2. For example, len 50 allocates 100 bytes.
                        IntPtr str_ = Marshal.AllocHGlobal((int)len * sizeof(char));
                        fixed (UInt32* stopPtr = &stop)
                        {
                            ret = f(
                              _ctrl,
                              str_,
                              len,
                              ref len,
                              stopPtr
                            );
                            // str is replaced only on OK. A failing second call leaves it empty
                            // and returns that result.
                            if (ret == RESULT.OK)
                            {
                                str = Marshal.PtrToStringUni(str_);
                            }
                        }
                        Marshal.FreeHGlobal(str_);
                    }
                }
            }
            _mutex.ReleaseMutex();

            return ret;
        }

        /// <summary>
        /// Returns 0 when the module is missing, no controller exists, or the native call fails. A
        /// real zero width therefore cannot be told apart from these failures.
        /// </summary>
        public UInt16 GetDisplayWidth()
        {
            if (IsModuleValid() == false)
            {
                return 0;
            }

            UInt16 width = 0, height = 0;
            RESULT ret = RESULT.ERROR;

            _mutex.WaitOne();
            // With no controller the native call is skipped and ret stays ERROR, so the method
            // returns 0.
            if (_ctrl != IntPtr.Zero)
            {
                ret = Marshal.GetDelegateForFunctionPointer<DllDelegate.GetDisplaySize>(_interface.GetDisplaySize)(
                        _ctrl,
                        ref width,
                        ref height
                      );
            }
            _mutex.ReleaseMutex();

            if (ret != RESULT.OK)
            {
                return 0;
            }
            return width;
        }

        /// <summary>
        /// Runs the same query as GetDisplayWidth but keeps the height. Here too, 0 stands for any
        /// failure.
        /// </summary>
        public UInt16 GetDisplayHeight()
        {
            if (IsModuleValid() == false)
            {
                return 0;
            }

            UInt16 width = 0, height = 0;
            RESULT ret = RESULT.ERROR;

            _mutex.WaitOne();
            if (_ctrl != IntPtr.Zero)
            {
                ret = Marshal.GetDelegateForFunctionPointer<DllDelegate.GetDisplaySize>(_interface.GetDisplaySize)(
                        _ctrl,
                        ref width,
                        ref height
                      );
            }
            _mutex.ReleaseMutex();

            if (ret != RESULT.OK)
            {
                return 0;
            }
            return height;
        }

        /// <summary>
        /// Fetches both values in one native call. (0, 0) stands for every failure case.
        /// </summary>
        public (UInt16 width, UInt16 height) GetDisplaySize()
        {
            if (IsModuleValid() == false)
            {
                return (0, 0);
            }

            UInt16 width = 0, height = 0;
            RESULT ret = RESULT.ERROR;

            _mutex.WaitOne();
            if (_ctrl != IntPtr.Zero)
            {
                ret = Marshal.GetDelegateForFunctionPointer<DllDelegate.GetDisplaySize>(_interface.GetDisplaySize)(
                        _ctrl,
                        ref width,
                        ref height
                      );
            }
            _mutex.ReleaseMutex();

            if (ret != RESULT.OK)
            {
                return (0, 0);
            }
            return (width, height);
        }
    }
}
