using System;
using System.Drawing;
using System.Runtime.InteropServices;

namespace solmetix.Flows
{
    /// <summary>
    /// The 8-byte header of the streamer's cursor message (OnReceiveCursorInfo): the hotspot, two
    /// little-endian 32-bit numbers; the image follows it.
    /// </summary>
    public class CursorHeader
    {
        public const int Size = 8;
        public uint HotspotX { get; private set; }
        public uint HotspotY { get; private set; }

        /// <summary>Reads the header from data[offset .. offset+count); fewer than 8 bytes leave it 0.</summary>
        public void Write(byte[] data, int offset, int count)
        {
            if (data == null || count < Size || offset < 0 || offset + Size > data.Length)
                return;
            HotspotX = BitConverter.ToUInt32(data, offset);
            HotspotY = BitConverter.ToUInt32(data, offset + 4);
        }
    }

    public static class CursorExtensions
    {
        [StructLayout(LayoutKind.Sequential)]
        private struct ICONINFO
        {
            public bool fIcon;
            public int xHotspot;
            public int yHotspot;
            public IntPtr hbmMask;
            public IntPtr hbmColor;
        }

        [DllImport("user32.dll")]
        private static extern bool GetIconInfo(IntPtr hIcon, out ICONINFO piconinfo);
        [DllImport("user32.dll")]
        private static extern IntPtr CreateIconIndirect(ref ICONINFO icon);
        [DllImport("user32.dll")]
        private static extern bool DestroyIcon(IntPtr hIcon);
        [DllImport("gdi32.dll")]
        private static extern bool DeleteObject(IntPtr hObject);

        /// <summary>
        /// The bitmap as a cursor of width x height; the hotspot (in the bitmap's pixels) is scaled
        /// with it.
        /// </summary>
        public static System.Windows.Forms.Cursor CreateResizedCursor(this Bitmap bmp, int width, int height, int hotspotX, int hotspotY)
        {
            width = Math.Max(1, width);
            height = Math.Max(1, height);
            using (var resized = new Bitmap(bmp, new System.Drawing.Size(width, height)))
            {
                IntPtr hIcon = resized.GetHicon();
                try
                {
                    GetIconInfo(hIcon, out ICONINFO info);
                    info.fIcon = false;
                    info.xHotspot = bmp.Width > 0 ? hotspotX * width / bmp.Width : 0;
                    info.yHotspot = bmp.Height > 0 ? hotspotY * height / bmp.Height : 0;
                    IntPtr hCursor = CreateIconIndirect(ref info);
                    if (info.hbmColor != IntPtr.Zero) DeleteObject(info.hbmColor);
                    if (info.hbmMask != IntPtr.Zero) DeleteObject(info.hbmMask);
                    return new System.Windows.Forms.Cursor(hCursor);
                }
                finally
                {
                    DestroyIcon(hIcon);
                }
            }
        }
    }
}
