/*
 * Screen geometry helpers built on WinForms Screen, plus screen saver state and per-monitor DPI.
 * ArrangeOnDesktop keeps a rectangle that touches any working area and otherwise centres it on the
 * primary one. ToDisplays, GetMonitorTotalWorkingArea and GetUnionRectangle compute
 * virtual-desktop layouts, where monitors left of or above the primary have negative coordinates.
 */
using common.Utilities;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Runtime.InteropServices;
using solmetix.JalbeLio;

namespace solmetix.Utilities
{
    public class Screens
    {
        /// <summary>
        /// Effective-DPI selector passed as GetDpiForMonitor's dpiType.
        /// </summary>
        public const int MDT_EFFECTIVE_DPI = 0;

        [DllImport("Shcore.dll")]
        static extern int GetDpiForMonitor(
            [In] IntPtr hmonitor,
            [In] int dpiType,
            [Out] out uint dpiX,
            [Out] out uint dpiY);

        public static Rectangle ArrangeOnDesktop(Rectangle rect)
        {
            // A rectangle contained in an area also intersects it, so the rectangle comes back
            // unchanged as soon as it overlaps any working area. Only one lying completely outside
            // every working area is recentred with RepositionCenter on the primary working area.
            foreach (var screen in System.Windows.Forms.Screen.AllScreens)
            {
                if (screen.WorkingArea.Contains(rect))
                {
                    return rect;
                }

                if (screen.WorkingArea.IntersectsWith(rect))
                {
                    return rect;
                }
            }

            return System.Windows.Forms.Screen.PrimaryScreen.WorkingArea.RepositionCenter(rect);
        }

        public static bool IsInPrimaryMonitor(Rectangle rect)
        {
            return System.Windows.Forms.Screen.PrimaryScreen.WorkingArea.IntersectsWith(rect);
        }

        public static int GetNumOfMonitors()
        {
            return System.Windows.Forms.Screen.AllScreens.Length;
        }

        public static System.Windows.Forms.Screen GetScreen(int i)
        {
            if (i < 0 || i >= System.Windows.Forms.Screen.AllScreens.Length)
            {
                return null;
            }
            return System.Windows.Forms.Screen.AllScreens[i];
        }

        public static bool ToDisplays(out List<DisplayData> lstDisplays, ref int originX, ref int originY)
        {
            lstDisplays = new List<DisplayData>();

            // IDs count from 1 in AllScreens order, but the primary is inserted first, so IDs need
            // not match list positions. originX and originY start at 0 and only decrease, so they
            // are never positive; monitors at X 0 and -1920 give originX -1920. Returns false only
            // when no screens are reported.
            int i = 1;
            originX = 0;
            originY = 0;
            foreach (var screen in System.Windows.Forms.Screen.AllScreens)
            {
                var display = new DisplayData("");
                display.ID = i++;
                display.IsPrimary = screen.Primary ? 1 : 0;
                display.X = screen.Bounds.X;
                if (screen.Bounds.X < originX)
                {
                    originX = screen.Bounds.X;
                }
                display.Y = screen.Bounds.Y;
                if (screen.Bounds.Y < originY)
                {
                    originY = screen.Bounds.Y;
                }
                display.Width = screen.Bounds.Width;
                display.Height = screen.Bounds.Height;

                if (screen.Primary)
                {
                    lstDisplays.Insert(0, display);
                }
                else
                {
                    lstDisplays.Add(display);
                }
            }

            return lstDisplays.Count > 0;
        }

        public static bool GetMonitorTotalWorkingArea(out Rectangle rct)
        {
            // Uses full Bounds rather than WorkingArea, and always returns true. Starting from an
            // empty rectangle at 0,0 keeps the origin at most 0 and the far corner at least 0.
            // Screens at (0,0,1920,1080) and (-1280,0,1280,1024) give X -1280, Y 0, width 3200 and
            // height 1080.
            bool ret = true;
            rct = new Rectangle();
            Point pt = new Point();
            foreach (var scn in System.Windows.Forms.Screen.AllScreens)
            {
                if (scn.Bounds.X < rct.X)
                {
                    rct.X = scn.Bounds.X;
                }
                if (scn.Bounds.Y < rct.Y)
                {
                    rct.Y = scn.Bounds.Y;
                }
                if (scn.Bounds.Right > pt.X)
                {
                    pt.X = scn.Bounds.Right;
                }
                if (scn.Bounds.Bottom > pt.Y)
                {
                    pt.Y = scn.Bounds.Bottom;
                }
            }

            rct.Width = pt.X - rct.X;
            rct.Height = pt.Y - rct.Y;
            return ret;
        }

        public static void GetUnionRectangle(bool originAtTopLeft, List<Rectangle> rectList, out List<Rectangle> resultRectList, out Rectangle rect)
        {
            // The union starts from the first rectangle, so it is not pinned to 0,0, and an empty
            // list yields an empty rectangle and list. resultRectList holds copies, because
            // Rectangle is a value type, so the input list is never shifted.
            rect = new Rectangle(0, 0, 0, 0);
            resultRectList = new List<Rectangle>();
            for (int i = 0; i < rectList.Count; i++)
            {
                if (i == 0)
                {
                    rect = rectList[i];
                }
                else
                {
                    int posX = Math.Min(rect.X, rectList[i].X);
                    int posY = Math.Min(rect.Y, rectList[i].Y);
                    int posRight = Math.Max(rect.Right, rectList[i].Right);
                    int posBottom = Math.Max(rect.Bottom, rectList[i].Bottom);

                    rect.X = posX;
                    rect.Y = posY;
                    rect.Size = new Size(posRight - posX, posBottom - posY);
                }

                resultRectList.Add(rectList[i]);
            }

            // Every copy is moved by the union's negated top-left so the union starts at 0,0; with
            // rectangles at X -100 and 0, both move right by 100.
            if (originAtTopLeft)
            {
                Point offset = new Point(-rect.X, -rect.Y);
                for (int j = 0; j < resultRectList.Count; j++)
                {
                    Rectangle moved = resultRectList[j];
                    moved.Offset(offset);
                    resultRectList[j] = moved;
                }
                rect.X = 0;
                rect.Y = 0;
            }
        }

        public static Rectangle GetMonitorRectFromWindow(IntPtr hWnd)
        {
            // Bounds of the monitor that Screen.FromHandle picks for the window.
            return System.Windows.Forms.Screen.FromHandle(hWnd).Bounds;
        }

        public static bool IsScreenSaverActive()
        {
            // Only checks whether a SCRNSAVE.EXE value exists under the user's Control
            // Panel\Desktop key. Constructing CRegistry here also creates that key when it is
            // missing.
            CRegistry deskReg = new CRegistry(Microsoft.Win32.RegistryHive.CurrentUser, @"Control Panel\Desktop");
            return deskReg.ExistValue("SCRNSAVE.EXE");
        }

        public static bool EnableScreenSaver(bool enable)
        {
            // Passes 1 to enable or 0 to disable with SPI_SETSCREENSAVEACTIVE, and 0 as the last
            // argument.
            return Win32.SystemParametersInfo(Win32.SPI_SETSCREENSAVEACTIVE, enable ? 1u : 0u, System.IntPtr.Zero, 0u);
        }

        public static System.Windows.DpiScale GetMonitorDpiFromPoint(int x, int y)
        {
            // The default of 1,1 is returned when no monitor contains the point, because
            // MONITOR_DEFAULTTONULL gives a null handle, or when GetDpiForMonitor returns a
            // failing HRESULT.
            System.Windows.DpiScale ds = new System.Windows.DpiScale(1,1);
            IntPtr handle = Win32.MonitorFromPoint(new Win32.W32Point(x, y), (uint)Win32.MonitorType.MONITOR_DEFAULTTONULL);
            if (handle != IntPtr.Zero)
            {
                uint dpix, dpiy;
                int hr = 0;
                hr = GetDpiForMonitor(handle, MDT_EFFECTIVE_DPI, out dpix, out dpiy);
                if(hr == 0)
                {
                    // Scale is relative to 96 DPI, so 144 DPI gives 1.5.
                    ds = new System.Windows.DpiScale((double)dpix / 96, (double)dpiy / 96);
                }
            }
            return ds;
        }
    }
}
