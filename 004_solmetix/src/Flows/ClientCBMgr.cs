using System.Collections.Generic;
using System.Collections.Specialized;
using System.Linq;
using System.Text;
using System.Text.Json.Nodes;
using System.Windows;

namespace common.ClipboardHelper
{
    /// <summary>
    /// Clipboard formats the home process hands to the sessions: text (CSTR), UTF-8 text, and a
    /// file list (CPDH). CSTR and CPDH are the types a session's RemoteTask.ClipboardSync takes,
    /// 13 (text) and 15 (file list); UTF8 is only noted locally, its number this build's own.
    /// </summary>
    public enum eClipboardFormat : uint
    {
        CSTR = 13,
        UTF8 = 2,
        CPDH = 15,
    }

    /// <summary>
    /// Reads the local clipboard for the sessions. Call on the UI thread.
    /// </summary>
    public class ClientCBMgr
    {
        private readonly HashSet<uint> _formats = new HashSet<uint>();

        /// <summary>
        /// Notes which of the formats the clipboard holds now.
        /// </summary>
        public void GetUpdatedCBFormats()
        {
            _formats.Clear();
            if (Clipboard.ContainsText())
            {
                _formats.Add((uint)eClipboardFormat.CSTR);
                _formats.Add((uint)eClipboardFormat.UTF8);
            }
            if (Clipboard.ContainsFileDropList())
                _formats.Add((uint)eClipboardFormat.CPDH);
        }

        public bool IsFormatSupport(uint fmt) => _formats.Contains(fmt);

        public bool IsClipboardEmpty() => _formats.Count == 0;

        /// <summary>
        /// The clipboard text as UTF-8.
        /// </summary>
        public bool GetCBData(uint fmt, out byte[] data)
        {
            data = null;
            if ((fmt != (uint)eClipboardFormat.CSTR && fmt != (uint)eClipboardFormat.UTF8) || !Clipboard.ContainsText())
                return false;
            data = Encoding.UTF8.GetBytes(Clipboard.GetText());
            return true;
        }

        /// <summary>
        /// The copied files as JSON: {"files":[path, ...]}; isExtension is set when a folder is among them.
        /// </summary>
        public string GrabClipboardContentInJson(ref bool isExtension)
        {
            StringCollection files = Clipboard.ContainsFileDropList() ? Clipboard.GetFileDropList() : new StringCollection();
            JsonArray arr = new JsonArray();
            foreach (string f in files)
            {
                arr.Add(f);
                if (System.IO.Directory.Exists(f))
                    isExtension = true;
            }
            return new JsonObject { ["files"] = arr }.ToJsonString();
        }

        public bool GetFileCPDHFile(string json, out byte[] data)
        {
            data = string.IsNullOrEmpty(json) ? null : Encoding.UTF8.GetBytes(json);
            return data != null && (JsonNode.Parse(json)?["files"] as JsonArray)?.Count > 0;
        }
    }
}
