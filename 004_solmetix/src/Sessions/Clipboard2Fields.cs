using System;
using System.Collections.Generic;
using System.Text;
using System.Text.Json;
using System.Text.Json.Nodes;
using System.Threading;
using solmetix.Clipboard2;
using solmetix.Log;

namespace solmetix.Sessions
{
    // Types of SessionCtrl's clipboard2 fields (SessionCtrl.cs:145-151): the local-to-remote side
    // of clipboard2. The catcher reads the local clipboard, the handler sends it to the streamer in
    // slices through SessionCtrl's clipboard2 socket and follows the streamer's acks.
    public class Clipboard2Handler
    {
        private const string ModuleName = "CB2Handler";

        /// <summary>
        /// Bytes of clipboard data per packet. The size is not in the tree: this build's.
        /// </summary>
        public const int SLICE_SIZE = 64 * 1024;

        private readonly IClipboard2Listener _sender;
        private readonly Clipboard2PosInfo _pos;
        private readonly object _lock = new object();
        private string _id = string.Empty;
        private Clipboard2DataFmt _data;
        private bool _pending;

        public Clipboard2Handler(IClipboard2Listener sender, Clipboard2PosInfo pos)
        {
            _sender = sender;
            _pos = pos;
        }

        /// <summary>
        /// Takes the caught clipboard data as the next upload (not sent yet) and returns its size.
        /// Of several formats the first is sent (the catcher puts the fullest first).
        /// </summary>
        public long Load(string id, List<Clipboard2DataFmt> formats)
        {
            lock (_lock)
            {
                _id = id ?? string.Empty;
                _data = (formats != null && formats.Count > 0) ? formats[0] : null;
                _pending = _data?.Data?.Length > 0;
                _pos.Reset();
                return _pending ? _data.Data.Length : 0;
            }
        }

        /// <summary>
        /// Sends the loaded data, once: every slice as one package, JSON {"id", "type":"data",
        /// "index", "slice", "format"} with the slice's bytes (index and slice as the streamer's own
        /// data packets carry them; "id" and "format" as in the hello). The streamer's acks then tell
        /// the progress. Returns the bytes sent.
        /// </summary>
        public long Sync()
        {
            string id;
            Clipboard2DataFmt data;
            int total;
            lock (_lock)
            {
                if (!_pending)
                    return 0;
                _pending = false;
                id = _id;
                data = _data;
                total = (data.Data.Length + SLICE_SIZE - 1) / SLICE_SIZE;
                _pos.Total = total;
                _pos.Index = -1;
            }

            for (int i = 0; i < total; i++)
            {
                int offset = i * SLICE_SIZE;
                uint size = (uint)Math.Min(SLICE_SIZE, data.Data.Length - offset);
                byte[] slice = new byte[size];
                Array.Copy(data.Data, offset, slice, 0, size);

                JsonObject json = new JsonObject();
                json["id"] = id;
                json["type"] = "data";
                json["index"] = i;
                json["slice"] = total;
                json["format"] = data.Format;
                string strJSON = json.ToJsonString();
                if (!_sender.OnSendClipboard2DataPackage(ref strJSON, slice, ref size))
                {
                    CLogger.LOG_ERR(ModuleName, "[CB2] send {0}/{1} failed", i, total);
                    return offset;
                }
            }
            CLogger.LOG_DEBUG(ModuleName, "[CB2] sent {0} bytes in {1} slices", data.Data.Length, total);
            return data.Data.Length;
        }

        /// <summary>
        /// An ack of the streamer: {"type":"ack", "index": n} marks slice n received. An ack for
        /// another upload (other "id") is ignored.
        /// </summary>
        public void OnAck(byte[] jsonData)
        {
            if (jsonData == null)
                return;
            try
            {
                JsonElement root = JsonDocument.Parse(Encoding.UTF8.GetString(jsonData).TrimEnd('\0')).RootElement;
                lock (_lock)
                {
                    if (root.TryGetProperty("id", out JsonElement id) && id.ValueKind == JsonValueKind.String && id.GetString() != _id)
                        return;
                    if (root.TryGetProperty("index", out JsonElement index) && index.TryGetInt32(out int i) && i > _pos.Index && i < _pos.Total)
                        _pos.Index = i;
                }
            }
            catch (Exception e)
            {
                CLogger.LOG_ERR(ModuleName, "[CB2] bad ack, {0}", e.Message);
            }
        }

        /// <summary>
        /// The last acked slice (zero-based, 0 before the first ack) and the slice count of the
        /// upload; false when nothing was sent.
        /// </summary>
        public bool GetUploadStatus(ref int curPacketIndex, ref int totalPackets)
        {
            lock (_lock)
            {
                if (_pos.Total <= 0)
                    return false;
                curPacketIndex = Math.Max(_pos.Index, 0);
                totalPackets = _pos.Total;
                return true;
            }
        }
    }

    /// <summary>
    /// Reads the local clipboard (on an STA thread, as the clipboard wants).
    /// </summary>
    public class Clipboard2Catcher
    {
        /// <summary>
        /// The clipboard2 format number of UTF-8 text: 2, one of the formats the hello offers
        /// (SRClipboardOPCtrl.SendHello: 1, 2, 16, 64, 512); the meaning of the numbers is not in
        /// the tree, 2 is taken as UTF-8 text as in common.ClipboardHelper.eClipboardFormat.
        /// </summary>
        public const uint FORMAT_UTF8 = 2;

        public bool IsEmpty()
        {
            bool empty = true;
            RunSta(() =>
            {
                var data = System.Windows.Forms.Clipboard.GetDataObject();
                empty = data == null || data.GetFormats().Length == 0;
            });
            return empty;
        }

        /// <summary>
        /// The clipboard's data in the formats clipboard2 sends: its text, as UTF-8.
        /// </summary>
        public List<Clipboard2DataFmt> Catch()
        {
            List<Clipboard2DataFmt> list = new List<Clipboard2DataFmt>();
            RunSta(() =>
            {
                if (System.Windows.Forms.Clipboard.ContainsText())
                {
                    string text = System.Windows.Forms.Clipboard.GetText(System.Windows.Forms.TextDataFormat.UnicodeText);
                    if (!string.IsNullOrEmpty(text))
                        list.Add(new Clipboard2DataFmt { Format = FORMAT_UTF8, Data = Encoding.UTF8.GetBytes(text) });
                }
            });
            return list;
        }

        private static void RunSta(Action action)
        {
            Action guarded = () =>
            {
                try { action(); }
                catch (Exception e) { CLogger.LOG_ERR("CB2Catcher", "clipboard read failed, {0}", e.Message); }
            };
            if (Thread.CurrentThread.GetApartmentState() == ApartmentState.STA)
            {
                guarded();
                return;
            }
            Thread t = new Thread(() => guarded());
            t.SetApartmentState(ApartmentState.STA);
            t.Start();
            t.Join();
        }
    }

    public class Clipboard2KibanaParam { }

    /// <summary>
    /// One clipboard format: its clipboard2 number and its bytes.
    /// </summary>
    public class Clipboard2DataFmt
    {
        public uint Format { get; set; }
        public byte[] Data { get; set; }
    }

    /// <summary>
    /// Where an upload stands: the last acked slice (-1: none) of Total slices.
    /// </summary>
    public class Clipboard2PosInfo
    {
        public int Index { get; set; } = -1;
        public int Total { get; set; }
        public void Reset() { Index = -1; Total = 0; }
    }
}
