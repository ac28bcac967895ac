/*
 * Gives icon images small list indices so that callers holding an equal key reuse one entry. A
 * string key maps to a position in _imageList: file keys come from the extension and shell file
 * info, and cloud icons from a fixed prefix plus their zero-padded index. Entries are only
 * appended and never removed. Reset clears the key map but keeps the images, so later adds append
 * fresh copies at higher indices.
 */
using System;
using WPF = System.Windows;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using solmetix.Utilities;
using System.IO;
using System.Windows.Media;

namespace solmetix.Sessions.FTC
{
    public class IconTable
    {
        private const string CLOUD_ICON_PREFMT = "@CLOUDICON@_{0:D08}";

        private Dictionary<string, int> _dictIconTable = new Dictionary<string, int>();
        private List<ImageSource> _imageList = new List<ImageSource>();

        public IconTable() {
        }

        public void Reset()
        {
            _dictIconTable.Clear();
        }

        /// <summary>
        /// Returns the stored index for a known key, otherwise reads the icon and appends it. It
        /// returns -1 when no icon could be read, including when attributes were given but the path
        /// is missing.
        /// </summary>
        public int AddIcon(string file, FileAttributes? attribute = null)
        {
            // With no attribute given, the key needs the file's own attributes, so a missing file
            // gives -1 before GetIconKey reads them.
            if (attribute == null && System.IO.File.Exists(file) == false && System.IO.Directory.Exists(file) == false) { return -1; }
            string keyName = GetIconKey(file, attribute);
            int idx = -1;
            if (_dictIconTable.ContainsKey(keyName)) {
                idx = _dictIconTable[keyName];
            } else {
                ImageSource iconBmp;
                if (GetFileIcon(file, out iconBmp)) {
                    // The new index is the list count before the append, so the first icon gets 0.
                    idx = _imageList.Count;
                    _dictIconTable[keyName] = _imageList.Count;
                    _imageList.Add(iconBmp);
                }
            }
            return idx;
        }

        private bool GetFileIcon(string file, out ImageSource imageSource)
        {
            imageSource = null;
            if (System.IO.File.Exists(file) == false && System.IO.Directory.Exists(file) == false) { return false; }
            imageSource = IconReader.GetFileIcon(file, IconReader.IconSize.Small, false);
            return true;
        }

        public string GetIconKey(string file, FileAttributes? attribute = null)
        {
            string keyName = "";
            string fileExt = "";

            // Without attributes these are read from disk, and AddIcon checks beforehand that the
            // path exists.
            FileAttributes fileAttri = attribute ?? System.IO.File.GetAttributes(file);
            if ((fileAttri & FileAttributes.Directory) == 0) {
                int pos = file.LastIndexOf('.');
                // Directories get no extension part; for a file, "report.txt" gives ".TXT".
                if (pos > 0) {
                    fileExt = file.Substring(pos).ToUpper();
                }
            }

            Shell32.SHFILEINFO shfi = new Shell32.SHFILEINFO();
            uint flags = 0x1500;
            // A nonzero result means the call filled shfi, and the key joins extension, icon
            // index, type name and display name; on failure the key stays empty.
            if ((uint)(int)solmetix.Utilities.Shell32.SHGetFileInfo(file, (uint)(attribute == null ? -1 : (int)attribute.Value), ref shfi, (uint)Marshal.SizeOf(shfi),
                ((attribute == null) ? flags : (flags | 0x10u))) != 0)
            {
                keyName = string.Format("{0}|{1}|{2}|{3}",
                    fileExt, shfi.iIcon, shfi.szTypeName, shfi.szDisplayName);
            }
            // Only the text fields are needed for the key, so the returned icon handle is released
            // here.
            if (shfi.hIcon != IntPtr.Zero) {
                User32.DestroyIcon(shfi.hIcon);
            }

            return keyName;
        }

        /// <summary>
        /// For a known cloud index the image is replaced at its existing list index; otherwise it
        /// is appended and mapped.
        /// </summary>
        public int AddCloudIcon(uint cloudIdx, in ImageSource imageSource)
        {
            int idx = -1;
            string keyName = string.Format(CLOUD_ICON_PREFMT, cloudIdx);
            if (_dictIconTable.ContainsKey(keyName)) {
                idx = _dictIconTable[keyName];
                if (idx < _imageList.Count) {
                    _imageList[idx] = imageSource;
                }
            }
            else {
                idx = _imageList.Count;
                _imageList.Add(imageSource);
                _dictIconTable[keyName] = idx;
            }
            return idx;
        }

        /// <summary>
        /// Returns -1 for a cloud index that was never added or was cleared by Reset.
        /// </summary>
        public int GetIdxByCloudIdx(uint cloudIdx)
        {
            int idx = -1;
            string keyName = string.Format(CLOUD_ICON_PREFMT, cloudIdx);
            if (_dictIconTable.ContainsKey(keyName)) {
                idx = _dictIconTable[keyName];
            }
            return idx;
        }

        public ImageSource GetIconByCloudIdx(uint cloudIdx)
        {
            int idx = GetIdxByCloudIdx(cloudIdx);
            if (idx < 0) { return null; }
            return _imageList[idx];
        }
    }
}
