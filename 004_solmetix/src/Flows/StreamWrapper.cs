using System;
using System.Runtime.InteropServices;
using System.Runtime.InteropServices.ComTypes;
using solmetix.DragDrop;
using solmetix.Log;
using solmetix.Sessions.FTC;
using STATSTG = System.Runtime.InteropServices.ComTypes.STATSTG;

namespace solmetix.Flows
{
    /// <summary>
    /// The COM stream Explorer reads a pasted or dropped remote file from (CFSTR_FILECONTENTS):
    /// it serves the bytes the file-copy download (FTCTaskDownloadFileCP, through
    /// DragSourceStreamDataSender) writes under the transfer id, from
    /// DragSourceStreamDataProvider, waiting for blocks not yet received. The listener hears when
    /// the last byte was read, or of an error. A transfer of size 0 serves nothing.
    /// </summary>
    [ComVisible(true)]
    public class StreamWrapper : IStream, ILogSource
    {
        public string ModuleName => "StreamWrapper";

        private readonly IStreamWrapperListener _listener;
        private readonly string _fileId;
        private readonly long _size;
        private DragSourceStreamDataProvider _provider;
        private long _position;
        private bool _reported;

        public StreamWrapper(IStreamWrapperListener listener, string fileId, long size)
        {
            _listener = listener;
            _fileId = fileId ?? "";
            _size = Math.Max(0, size);
        }

        /// <summary>Opens the provider of the transfer's temp files; false when they cannot be made.</summary>
        public bool InitStream()
        {
            if (_size == 0)
                return true;
            _provider = new DragSourceStreamDataProvider(_fileId, _size);
            if (!_provider.InitProvider())
            {
                CLogger.LOG_ERR(ModuleName, "[{0}] provider init failed", _fileId);
                Report(false);
                return false;
            }
            _provider.Start();
            return true;
        }

        private void Report(bool finished)
        {
            if (_reported) return;
            _reported = true;
            if (finished) _listener?.OnStreamFinish(_fileId);
            else _listener?.OnStreamError(_fileId);
        }

        public void Read(byte[] pv, int cb, IntPtr pcbRead)
        {
            int read = 0;
            if (_provider != null && _position < _size && cb > 0)
            {
                var buf = new byte[(int)Math.Min(cb, _size - _position)];
                bool done = false;
                if (_provider.GetData(_position, ref buf, ref read, ref done))
                {
                    Array.Copy(buf, pv, read);
                    _position += read;
                    if (_position >= _size)
                        Report(true);
                }
                else
                {
                    CLogger.LOG_ERR(ModuleName, "[{0}] read at {1} failed", _fileId, _position);
                    Report(false);
                }
            }
            else if (_size == 0)
            {
                Report(true);
            }
            if (pcbRead != IntPtr.Zero)
                Marshal.WriteInt32(pcbRead, read);
        }

        public void Seek(long dlibMove, int dwOrigin, IntPtr plibNewPosition)
        {
            long pos = dwOrigin switch
            {
                0 => dlibMove,              // STREAM_SEEK_SET
                1 => _position + dlibMove,  // STREAM_SEEK_CUR
                2 => _size + dlibMove,      // STREAM_SEEK_END
                _ => _position,
            };
            _position = Math.Max(0, Math.Min(pos, _size));
            if (plibNewPosition != IntPtr.Zero)
                Marshal.WriteInt64(plibNewPosition, _position);
        }

        public void Stat(out STATSTG pstatstg, int grfStatFlag)
        {
            pstatstg = new STATSTG { type = 2 /* STGTY_STREAM */, cbSize = _size };
        }

        public void Write(byte[] pv, int cb, IntPtr pcbWritten) => throw new NotSupportedException();
        public void SetSize(long libNewSize) => throw new NotSupportedException();
        public void CopyTo(IStream pstm, long cb, IntPtr pcbRead, IntPtr pcbWritten) => throw new NotSupportedException();
        public void Commit(int grfCommitFlags) { }
        public void Revert() { }
        public void LockRegion(long libOffset, long cb, int dwLockType) => throw new NotSupportedException();
        public void UnlockRegion(long libOffset, long cb, int dwLockType) => throw new NotSupportedException();
        public void Clone(out IStream ppstm) => throw new NotSupportedException();
    }
}
