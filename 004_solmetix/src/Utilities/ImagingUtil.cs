using System;
using System.Drawing;
using System.IO;
using System.Runtime.InteropServices;

namespace solmetix.Utilities
{
    public class ImagingUtil
    {
        private const uint ICON_RESOURCE_VERSION = 0x00030000;

        [DllImport("user32.dll", SetLastError = true)]
        private static extern IntPtr CreateIconFromResourceEx(byte[] presbits, uint dwResSize, bool fIcon, uint dwVer, int cxDesired, int cyDesired, uint flags);

        /// <summary>
        /// An icon held in data[offset..offset+size): an .ico image (it starts 00 00 01 00) or the
        /// bits of one icon resource. False, and bitmap null, when it is neither.
        /// </summary>
        public static bool LoadIconFromMemory(byte[] data, int offset, int size, out Bitmap bitmap)
        {
            bitmap = null;
            if (data == null || offset < 0 || size <= 0 || offset + size > data.Length)
                return false;

            try
            {
                if (size >= 4 && data[offset] == 0 && data[offset + 1] == 0 && data[offset + 2] == 1 && data[offset + 3] == 0)
                {
                    using (MemoryStream ms = new MemoryStream(data, offset, size))
                    using (Icon icon = new Icon(ms))
                    {
                        bitmap = icon.ToBitmap();
                    }
                    return true;
                }

                byte[] bits = new byte[size];
                Array.Copy(data, offset, bits, 0, size);
                IntPtr hIcon = CreateIconFromResourceEx(bits, (uint)size, true, ICON_RESOURCE_VERSION, 0, 0, 0);
                if (hIcon == IntPtr.Zero)
                    return false;
                using (Icon icon = Icon.FromHandle(hIcon))
                {
                    bitmap = icon.ToBitmap();
                }
                User32.DestroyIcon(hIcon);
                return true;
            }
            catch (Exception)
            {
                bitmap = null;
                return false;
            }
        }
    

        /// <summary>
        /// The frame of an .ico (a pack or file URI) whose width is closest to size, for a WPF Image.
        /// </summary>
        public static System.Windows.Media.ImageSource LoadIconFrame(string uri, int size)
        {
            var decoder = new System.Windows.Media.Imaging.IconBitmapDecoder(new Uri(uri, UriKind.RelativeOrAbsolute),
                System.Windows.Media.Imaging.BitmapCreateOptions.None, System.Windows.Media.Imaging.BitmapCacheOption.OnLoad);
            System.Windows.Media.Imaging.BitmapFrame best = decoder.Frames[0];
            foreach (var frame in decoder.Frames)
            {
                if (Math.Abs(frame.PixelWidth - size) < Math.Abs(best.PixelWidth - size))
                    best = frame;
            }
            return best;
        }
}
}
