/*
 * Fetches shell icons for a file name or a folder path and turns GDI icons and bitmaps into WPF
 * ImageSource objects. Each fetch gets an icon handle from the shell, clones it into a managed
 * Icon and destroys the shell's handle. The clone is converted through an HBITMAP that is freed
 * right after WPF copies it. Conversion errors are logged and give null.
 */
using System;
using System.Drawing;
using System.Windows.Media.Imaging;
using System.Runtime.InteropServices;
using System.Windows.Interop;
using System.Windows;
using System.Windows.Media;
using solmetix.Log;

namespace solmetix.Utilities
{
    public class IconReader
    {
        /// <summary>
        /// Frees the GDI bitmap handles that GetHbitmap creates in the ToImageSource methods.
        /// </summary>
        [DllImport("gdi32.dll", SetLastError = true)]
        private static extern bool DeleteObject(IntPtr hObject);
        #region Enums
        public enum IconSize
        {
            Large = 0,
            Small = 1
        }

        public enum FolderType
        {
            Open = 0,
            Closed = 1
        }

        #endregion
        /// <summary>
        /// Creates a BitmapSource that contains the icon of the specified file.
        /// </summary>
        /// <param name="name">Name of the file.</param>
        /// <param name="size">Large or small.</param>
        /// <param name="linkOverlay">If true, overlay the link icon.</param>
        /// <returns>The icon in the form of a BitmapSource.</returns>
        public static ImageSource GetFileIcon(string name, IconReader.IconSize size, bool linkOverlay)
        {
            Shell32.SHFILEINFO shfi = new Shell32.SHFILEINFO();

            // With SHGFI_USEFILEATTRIBUTES the shell picks the icon from the name and the Normal
            // attribute passed below, so the file need not exist.
            uint flags = Shell32.SHGFI_ICON | Shell32.SHGFI_USEFILEATTRIBUTES;
            if (true == linkOverlay) flags += Shell32.SHGFI_LINKOVERLAY;
            /* Check the size specified for return. */
            if (IconSize.Small == size)
                flags += Shell32.SHGFI_SMALLICON;
            else
                flags += Shell32.SHGFI_LARGEICON;

            Shell32.SHGetFileInfo(name, (uint)System.IO.FileAttributes.Normal, ref shfi, (uint)Marshal.SizeOf(shfi), flags);
            System.Drawing.Icon icon = null;

            try
            {
                // Any exception from wrapping the handle is swallowed and leads to null below.
                icon = System.Drawing.Icon.FromHandle(shfi.hIcon);
            }
            catch
            {
                
            }

            if (null == icon)
            {
                return null;
            }

            // The clone has its own handle, so the shell's handle can be destroyed at once while
            // the clone is converted and then disposed by the using block.
            System.Drawing.Icon icon1 = (System.Drawing.Icon)icon.Clone();
            // Delete the handle to the icon.
            User32.DestroyIcon(shfi.hIcon);

            using (icon1)
            {
                return ToImageSource(icon1);
            }
        }

        public static ImageSource GetFolderIcon(String Path, IconReader.IconSize size = IconReader.IconSize.Small, IconReader.FolderType folderType = IconReader.FolderType.Open)
        {
            // The same lookup as for files but with the directory attribute, and it asks for the
            // open-folder icon unless Closed is given; the defaults give a small open folder.
            uint flags = Shell32.SHGFI_ICON | Shell32.SHGFI_USEFILEATTRIBUTES;

            if (FolderType.Open == folderType)
            {
                flags += Shell32.SHGFI_OPENICON;
            }

            if (IconSize.Small == size)
            {
                flags += Shell32.SHGFI_SMALLICON;
            }
            else
            {
                flags += Shell32.SHGFI_LARGEICON;
            }

            // Get the folder icon
            Shell32.SHFILEINFO shfi = new Shell32.SHFILEINFO();

            Shell32.SHGetFileInfo(Path,
                     Shell32.FILE_ATTRIBUTE_DIRECTORY,
                     ref shfi,
                     (uint)Marshal.SizeOf(shfi),
                     flags);

            // With no icon handle from the shell, the method returns null without wrapping or
            // destroying anything.
            if(shfi.hIcon != IntPtr.Zero)
            {
                Icon.FromHandle(shfi.hIcon);

                System.Drawing.Icon icon1 = (System.Drawing.Icon)System.Drawing.Icon.FromHandle(shfi.hIcon).Clone();
                User32.DestroyIcon(shfi.hIcon);

                using (icon1)
                {
                    return ToImageSource(icon1);
                }
            }

            return null;
        }

        public static ImageSource ToImageSource(System.Drawing.Icon icon)
        {
            try
            {
                IntPtr hIcon;
                // The Bitmap is disposed once its HBITMAP exists. CreateBitmapSourceFromHBitmap
                // copies the pixels, so the HBITMAP can be deleted right after.
                using (var bmp = icon.ToBitmap())
                {
                    hIcon = bmp.GetHbitmap();
                }
                var ret = System.Windows.Interop.Imaging.CreateBitmapSourceFromHBitmap(
                    hIcon,
                    IntPtr.Zero,
                    System.Windows.Int32Rect.Empty,
                    System.Windows.Media.Imaging.BitmapSizeOptions.FromEmptyOptions());

                // A failed delete throws a Win32Exception carrying the last error, and the catch
                // logs it with its HRESULT in hex. The method then returns null, and the converted
                // image is discarded.
                if (!DeleteObject(hIcon))
                {
                    throw new System.ComponentModel.Win32Exception();
                }
                return ret;
            }
            catch(Exception ex)
            {
                CLogger.LOG_ERR("IconReader", "From Icon:{0}(0x{1:X8})", ex.Message, ex.HResult);
            }

            return null;
        }

        /// <summary>
        /// The same conversion for a Bitmap the caller supplies; this method does not dispose it.
        /// </summary>
        public static ImageSource ToImageSource(System.Drawing.Bitmap bitmap)
        {
            try {
                var hIcon = bitmap.GetHbitmap();
                var ret = System.Windows.Interop.Imaging.CreateBitmapSourceFromHBitmap(
                    hIcon,
                    IntPtr.Zero,
                    System.Windows.Int32Rect.Empty,
                    System.Windows.Media.Imaging.BitmapSizeOptions.FromEmptyOptions());

                if (!DeleteObject(hIcon))
                {
                    throw new System.ComponentModel.Win32Exception();
                }
                return ret;
            }
            catch(Exception ex)
            {
                CLogger.LOG_ERR("IconReader", "From Bitmap:{0}(0x{1:X8})", ex.Message, ex.HResult);
            }

            return null;
        }
    }
    

    public class User32
    {
        [DllImport("User32.dll")]
        public static extern int DestroyIcon(IntPtr hIcon);
    }
}
