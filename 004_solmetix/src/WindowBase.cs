/*
 * Base window for the application's tabbed windows. It keeps a shared static list of open windows
 * and places a new window under the cursor, optionally starting a drag. While the window moves, it
 * looks for another WindowBase whose tab strip lies under the cursor and hands the docking to
 * TryDockWindow. It switches full screen on and off, keeping a restore rectangle in DIPs, and
 * saves or loads the window bounds as a comma-separated registry string. Subclasses supply the
 * hooks: TabPanelRect, TryDockWindow, CanDockAt, OnMouseLeftButtonUp, MaximizeOrNormalizeWindow
 * and DragMoveHandler. Win32 cursor and monitor coordinates are in physical pixels and are divided
 * by DpiScale to get WPF units.
 */
using common.Utilities;
using ChromeTabs;
using Microsoft.Win32;
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Linq;
using System.Runtime.InteropServices;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Input;
using System.Windows.Interop;
using solmetix.Common;
using solmetix.definitions;
using solmetix.Flows;
using solmetix.Log;
using solmetix.Utilities;
using solmetix.ViewModel;
using static solmetix.Utilities.Win32;
using Application = System.Windows.Application;
using Point = System.Windows.Point;
using Rect = System.Windows.Rect;
using Win32 = solmetix.Utilities.Win32;

namespace solmetix
{
    public class WindowBase : Window, ILogSource
    {
        protected bool _mouseLeftButtonPressed;
        private bool _isFullScreen = false; // full screen is not same as maximaize
        /// <summary>
        /// Bounds in DIPs to return to when leaving full screen. StoreWindowRect writes it, and
        /// RestoreWindowRect and SaveWindowPos2Registry read it.
        /// </summary>
        private Rect _rctPosition4Restore;
        /// <summary>
        /// Window state captured on entering full screen, used to decide whether to re-maximize and
        /// what flag to save.
        /// </summary>
        private WindowState _lastWindowState;
        /// <summary>
        /// Shared by every instance; OnClosed removes a window from it, and OnLoaded checks how
        /// many are open.
        /// </summary>
        public static CustomEventList<WindowBase> OpenWindows = new CustomEventList<WindowBase>();
        public WindowBase()
        {
            // The setter also pushes the value to TabContainer items, but only those present in a
            // ViewModelMain DataContext at this point.
            this.IsFullScreen = false; // make sure show the icon of full screen
        }

        /// <summary>
        /// Pixel-to-DIP divisor: at 1.5, a cursor X of 300 pixels becomes 200 DIPs.
        /// </summary>
        protected double _dpiScale = 1.0;
        public double DpiScale { get => _dpiScale; set => _dpiScale = value; }
        public double OriginalDpiScale { get; set; }
        public UITask BackgroundTask { get; set; }
        /// <summary>
        /// Only the first drag through MoveWindow jumps the window under the cursor.
        /// </summary>
        protected bool _firstDragAfterWinCreated = true;

        /// <summary>
        /// Tab strip area relative to the window's top-left corner; FindWindowUnderThisAt offsets
        /// it by the window rect to hit-test the cursor.
        /// </summary>
        protected virtual Rect TabPanelRect => new Rect();


        public bool MoveToCursorAtLoaded { get; set; }
        protected bool PreferMaximized { get; private set; }
        public virtual string ModuleName => "Winbase";

        /// <summary>
        /// Returning true means this window's content was taken by targetWin; OnLocationChanged
        /// then closes this window.
        /// </summary>
        protected virtual bool TryDockWindow(Point absoluteScreenPosition, System.Windows.Window targetWin) { return false; }
        protected virtual void OnLoaded(object sender, RoutedEventArgs args)
        {
            var win = (System.Windows.Window)sender;
            // Detaches itself, so the placement logic runs only for the first Loaded.
            win.Loaded -= OnLoaded;
            if (OpenWindows.Count > 1)
            {
                var sortedWindows = Application.Current.Windows.OfType<Window>().Where(x =>
                    x.GetType().ToString() !=
                    "Microsoft.VisualStudio.DesignTools.WpfTap.WpfVisualTreeService.Adorners.AdornerWindow" &&
                    x.GetType().ToString() !=
                    "Microsoft.VisualStudio.DesignTools.WpfTap.WpfVisualTreeService.Adorners.AdornerLayerWindow")
                    .SortWindowsTopToBottom();
                if (sortedWindows.Count() >= 2)
                {
                    // When other windows are open and no button is held, the window keeps the
                    // position it already has.
                    if (Mouse.LeftButton == MouseButtonState.Released)
                    {
                        var secondWin = sortedWindows.ElementAt(1);
                        var state = secondWin.WindowState;

                        return;
                    }
                }
            }
            Point cursorPosition = new Point();
            if (MoveToCursorAtLoaded)
            {
                W32Point pp = new W32Point();
                Win32.GetCursorPos(ref pp);
                // cursorPosition starts at (0,0), so this branch runs unless the cursor is exactly
                // at the screen origin; in that case the method ends without moving the window.
                if (!cursorPosition.X.BeEqualTo(pp.X) || !cursorPosition.Y.BeEqualTo(pp.Y))
                {
                    cursorPosition.X = pp.X;
                    cursorPosition.Y = pp.Y;
                    // Queued on the dispatcher: it moves to the cursor, then re-reads it after 50
                    // ms to catch movement during the delay, then drags.
                    Dispatcher.BeginInvoke(new Func<Task>(async () =>
                    {
                        Win32.GetCursorPos(ref cursorPosition);
                        MoveWindow(win, cursorPosition);
                        await Task.Delay(50);
                        Win32.GetCursorPos(ref cursorPosition);
                        MoveWindow(win, cursorPosition);
                        win.DragMove();
                        // For a window whose only tab carries that key prefix, it waits for the
                        // button release and then runs OnMouseLeftButtonUp.
                        if (win.DataContext is ViewModelBase vmb && vmb.ItemCollection.Count == 1 &&
                            vmb.ItemCollection[0].UIKey.StartsWith("ASpecialKeyForDraggingWindow"))
                        {
                            (win as WindowBase)?.TrackingLButtonUpThenClose();
                        }
                    }));
                    return;
                }
            }
            else
            {
                // MoveWindow only repositions or drags while the left button is held.
                MoveWindow(win, cursorPosition);
            }
        }
        /// <summary>
        /// Copies win's size and offsets this window by 25 from win. If win's right edge passes its
        /// monitor's right edge, the offset is taken from the monitor's top-left instead. Example:
        /// monitor right 1920, win at Left 1500 and width 500 gives 2000 &gt; 1920, so the monitor
        /// corner is used.
        /// </summary>
        public void ResizeAndMoveWindowNextTo(System.Windows.Window win)
        {
            Width = win.Width;
            Height = win.Height;
            var rect = GetMonitorRectFromWindow(((HwndSource)PresentationSource.FromVisual(win)).Handle);
            if (win.Left + win.ActualWidth > rect.Right)
            {
                Left = rect.Left + 25;
                Top = rect.Top + 25;
            }
            else
            {
                Left = win.Left + 25;
                Top = win.Top + 25;
            }
        }

        protected virtual void OnTabClosed(ITabBase vm) { }
        protected void ItemCollection_CollectionChanged(object sender, System.Collections.Specialized.NotifyCollectionChangedEventArgs args)
        {
            var vm = DataContext as ViewModelMain;
            // Closes the window once its last tab is gone.
            if (vm != null && vm.ItemCollection.Count == 0)
            {
                Close();
            }
        }

        protected int TabCount()
        {
            if (DataContext is ViewModelMain vm)
                return vm.ItemCollection.Count;
            return 0;
        }
        protected void OnClosed(object sender, EventArgs args)
        {
            var winbase = sender as WindowBase;
            if (winbase == null)
                return;
            // Position is saved before tabs are closed, while the window still has its bounds;
            // ToArray snapshots the tabs because closing each one changes ItemCollection.
            SaveWindowPos2Registry(winbase);
            OpenWindows.Remove(winbase);
            var dc = winbase.DataContext as ViewModelMain;
            if (dc != null)
            {
                foreach (var vm in dc.ItemCollection.ToArray())
                {
                    dc.CloseTabCommand.Execute(vm);
                }
            }
        }
        protected void OnLocationChanged(object sender, EventArgs args)
        {
            var win = (System.Windows.Window)sender;
            if (win == null)
                return;
            if (win.IsLoaded == false)
                return;

            // A cursor read failure throws, based on the last Win32 error.
            W32Point pt = new W32Point();
            if (GetCursorPos(ref pt) == false)
            {
                Marshal.ThrowExceptionForHR(Marshal.GetHRForLastWin32Error());
            }
            Point point = new Point(pt.X, pt.Y);
            if (CanDockAt() == false)
                return;
            // Docks only onto a different WindowBase whose tab strip is under the cursor; if the
            // target accepts, this window closes.
            var findWin = FindWindowUnderThisAt(win, point);
            if (findWin != null && findWin.Equals(win) == false)
            {
                if (TryDockWindow(point, findWin))
                {
                    win.Close();
                }
            }
        }
        /// <summary>
        /// True for a tab item, a tab panel, an element with a tab panel among its direct logical
        /// children, or an element anywhere in the templated-parent chain of a ChromeTabItem.
        /// </summary>
        protected bool CanInsertTabItem(FrameworkElement element)
        {
            if (element is ChromeTabItem)
                return true;
            if (element is ChromeTabPanel)
                return true;
            var child = LogicalTreeHelper.GetChildren(element).Cast<object>().FirstOrDefault(x => x is ChromeTabPanel);
            if (null != child)
                return true;

            FrameworkElement fe = element;
            while (fe?.TemplatedParent != null)
            {
                var potentialMatch = fe.TemplatedParent;
                if (potentialMatch is ChromeTabItem)
                    return true;

                fe = fe.TemplatedParent as FrameworkElement;
            }

            return false;
        }

        // arg 1 is this window, arg 2 is the point of intersect
        private WindowBase FindWindowUnderThisAt(Window source, Point screenPoint)
        {
            // Skips design-tool adorner windows and sorts top to bottom. It keeps maximized
            // windows, even source or a non-WindowBase, plus every other WindowBase.
            var windows = Application.Current.Windows.OfType<Window>().Where(x =>
                    x.GetType().ToString() !=
                    "Microsoft.VisualStudio.DesignTools.WpfTap.WpfVisualTreeService.Adorners.AdornerWindow" &&
                    x.GetType().ToString() !=
                    "Microsoft.VisualStudio.DesignTools.WpfTap.WpfVisualTreeService.Adorners.AdornerLayerWindow")
                .SortWindowsTopToBottom()
                .Where(win => win.WindowState == WindowState.Maximized || (false == ReferenceEquals(win, source) && win is WindowBase));
            Window source2 = null;
            foreach (Window win in windows)
            {
                var rect = Win32.GetWindowRect(win);
                // Default strip: 32 high, starting 40 right of the left edge; a WindowBase
                // replaces it with its TabPanelRect.
                Rect winPanelRect = new Rect(new Point(rect.Left + 40, rect.Top), new Size(rect.Width, 32));
                if (win is WindowBase baseWin)
                {
                    var item = baseWin.TabPanelRect;
                    winPanelRect = new Rect(new Point(rect.Left + item.Left, rect.Top + item.Top), new Size(item.Width, item.Height));
                }
                if (winPanelRect.Contains(screenPoint))
                {
                    source2 = win;
                    break;
                }

                // Hitting the body of a higher window ends the search, so windows beneath it are
                // never chosen; a hit on a non-WindowBase strip yields null.
                if (rect.Contains(screenPoint))
                {
                    break;
                }
            }
            return source2 as WindowBase;
        }

        /// <summary>
        /// Queued on the dispatcher, with the window kept Topmost while dragging. DragMove returns
        /// once the button is released. The first drag puts the cursor 128 DIPs right and 18 DIPs
        /// down from the corner: a cursor at 600 pixels with scale 1.5 gives Left 400 - 128 = 272.
        /// </summary>
        public void MoveWindow(Window win, Point pt)
        {
            Dispatcher.BeginInvoke(new Action(() =>
            {
                win.Topmost = true;
                if (Mouse.LeftButton == MouseButtonState.Pressed)
                {
                    if (_firstDragAfterWinCreated)
                    {
                        _firstDragAfterWinCreated = false;
                        win.Left = (pt.X / DpiScale) - 128;
                        win.Top = (pt.Y / DpiScale) - 18;
                    }
                    win.DragMove();
                }
                win.Topmost = false;
            }));
        }

        public async Task TrackingLButtonUpThenClose()
        {
            // Waits on the released-button condition, then raises OnMouseLeftButtonUp with a
            // synthesized left-button event.
            await AsyncHelper.DoItIf(20000, 50, () => Mouse.LeftButton == MouseButtonState.Released,
                () =>
                {
                    OnMouseLeftButtonUp(this, new MouseButtonEventArgs(Mouse.PrimaryDevice, Environment.TickCount, MouseButton.Left));
                });
        }

        protected virtual void OnMouseLeftButtonUp(object sender, MouseButtonEventArgs args) { }

        protected virtual bool CanDockAt() { return true; }
        public bool IsFullScreen
        {
            get
            {
                return _isFullScreen;
            }
            // Tabs added after this assignment do not receive the value from here.
            private set
            {
                var dc = DataContext as ViewModelMain;
                if (dc != null)
                {
                    foreach (var itf in dc.ItemCollection)
                    {
                        if (itf is TabContainer tc)
                            tc.IsFullScreen = value;
                    }
                }
                _isFullScreen = value;
            }
        }

        public WindowState LastWindowState => _lastWindowState;

        protected void StoreWindowRect(Rect rect)
        {
            // Converts pixels to DIPs: 1500 pixels at scale 1.5 store 1000.
            _rctPosition4Restore.X = rect.X / DpiScale;
            _rctPosition4Restore.Y = rect.Y / DpiScale;
            _rctPosition4Restore.Width = rect.Width / DpiScale;
            _rctPosition4Restore.Height = rect.Height / DpiScale;
        }

        public virtual void RestoreWindowRect()
        {
            // Does nothing unless in full screen. A window that was maximized gets
            // _lastWindowState set to Normal and is maximized again before the stored bounds are
            // applied.
            if (!IsFullScreen)
                return;

            if (_lastWindowState == WindowState.Maximized)
            {
                _lastWindowState = WindowState.Normal; // restore state to normal first
                WindowState = WindowState.Maximized; // then maximize it
            }
            Left = _rctPosition4Restore.X;
            Top = _rctPosition4Restore.Y;
            Width = _rctPosition4Restore.Width;
            Height = _rctPosition4Restore.Height;
            Topmost = false;
            ResizeMode = ResizeMode.CanResize;
            IsFullScreen = false;
        }

        public virtual void FullScreen()
        {
            // Captures the state first. From Maximized the window is switched to Normal and keeps
            // the restore rect already stored. From any other state, the current Win32 window rect
            // is stored.
            if (IsFullScreen)
                return;

            _lastWindowState = WindowState;
            var hwndSource = (HwndSource)PresentationSource.FromVisual(this);
            var rctMonitor = Win32.GetMonitorRectFromWindow(hwndSource.Handle);
            CLogger.LOG_INFO(ModuleName, "Full screen resolution:{0},{1}({2}x{3}),last win state={4}", rctMonitor.Left, rctMonitor.Top, rctMonitor.Width, rctMonitor.Height, _lastWindowState);
            if (_lastWindowState == WindowState.Maximized)
            {
                WindowState = WindowState.Normal;
            }
            else // Both for normal and minimized state
            {
                Win32.GetWindowRect(hwndSource.Handle, out Win32.CRECT rct);
                Rect win4Stored = new Rect(rct.X, rct.Y, rct.Width, rct.Height);
                StoreWindowRect(win4Stored);
            }
            // Runs later on the dispatcher. It covers the monitor with 8 pixels extra left, right
            // and bottom, and 9 above. Example at scale 1 with a 1920x1080 monitor at 0,0: Left
            // -8, Top -9, Width 1936, Height 1097.
            Dispatcher.BeginInvoke(new Action(() =>
            {
                double margin = 8;
                double extra = 9;// To cover the gap left and above
                Left = (rctMonitor.Left - margin) / DpiScale;
                Top = (rctMonitor.Top - extra) / DpiScale;
                Width = (rctMonitor.Width + margin * 2) / DpiScale;
                Height = (rctMonitor.Height + extra + margin) / DpiScale;
                Topmost = false;
                ResizeMode = ResizeMode.NoResize;
                IsFullScreen = true;
            }));
        }

        public void SaveWindowPos2Registry(WindowBase win)
        {
            // Fields are rounded to whole numbers, such as "100,50,1280,720,0".
            string sz = string.Format("{0:0.},{1:0.},{2:0.},{3:0.},0",
                win.Left, win.Top, win.Width, win.Height);
            // check maximized state and full screen state,
            // full screen and max are same in Chrome's implementation
            if (win.WindowState == WindowState.Maximized || IsFullScreen)
            {
                // Maximized or full screen saves the restore rect instead. The flag is 1 when
                // maximized now, or when full screen was entered from Maximized.
                bool preferMaxWindow = win.WindowState == WindowState.Maximized ||
                    (_lastWindowState == WindowState.Maximized && IsFullScreen);
                sz = string.Format("{0:0.},{1:0.},{2:0.},{3:0.},{4}",
                    _rctPosition4Restore.X, _rctPosition4Restore.Y, _rctPosition4Restore.Width,
                    _rctPosition4Restore.Height, preferMaxWindow ? "1" : "0");
            }

            CRegistry registry = new CRegistry(RegistryHive.CurrentUser, Consts.REG_KEY_PATH);
            registry.SetStringValue("LastWinPos", sz);
        }

        public void RestoreWindowPosFromRegistry()
        {
            CRegistry registry = new CRegistry(RegistryHive.CurrentUser, Consts.REG_KEY_PATH);
            string szPos = registry.GetStringValue("LastWinPos");
            var arrayPos = szPos.Split(',');
            // Collapsed while the values are applied, then shown again.
            Visibility = Visibility.Collapsed;
            for (int index = 0; index < arrayPos.Length; ++index)
            {
                // A field that fails to parse is skipped. The fifth field always enters the switch
                // and is checked with int.TryParse there, and any fields past the fifth match no
                // case.
                if (double.TryParse(arrayPos[index], out double dbl) || index > 3)
                {
                    switch (index)
                    {
                        case 0:
                            // All four values are stored in DIPs and are applied as stored.
                            this.Left = dbl; break;
                        case 1:
                            this.Top = dbl; break;
                        case 2:
                            this.Width = dbl; break;
                        case 3:
                            this.Height = dbl; break;
                        case 4:
                            if (int.TryParse(arrayPos[index], out int n))
                                PreferMaximized = n == 0 ? false : true;
                            break;
                    }
                }
            }

            Visibility = Visibility.Visible;
        }

        public virtual void ResizeRootGrid(bool shrink, bool checkWindowState = false) { }

        public virtual void MaximizeOrNormalizeWindow(bool ignorePosition = false) { }

        protected virtual void DragMoveHandler() { }

        protected void StartDragging(double ratioX)
        {
            // A maximized window is normalized first so it can be moved.
            if (this.WindowState == WindowState.Maximized)
            {
                MaximizeOrNormalizeWindow(true);
            }

            Dispatcher.BeginInvoke(new Action(() =>
            {
                // ratioX picks where the cursor lands across the width minus 90. Example:
                // ActualWidth 1090 and ratio 0.3 put the cursor 300 DIPs from the left edge.
                var diffX = (ActualWidth - 90) * ratioX;
                MoveToCursor(diffX);
                DragMoveHandler();
            }));
        }
        protected void MoveToCursor(double diffX = 50, double diffY = 15)
        {
            W32Point point = new W32Point();
            Win32.GetCursorPos(ref point);
            // diffX is subtracted after scaling, in DIPs, while diffY is subtracted before
            // scaling, in pixels. Example at scale 1.5 with the cursor at (300,10) and the
            // defaults: Left 150; Top (10-15)/1.5 is negative, so it becomes 5.
            double dbl = point.X / DpiScale - diffX;
            if (dbl < 0)
                dbl = 0;
            Left = dbl;
            dbl = (point.Y - diffY) / DpiScale;
            if (dbl < 0)
                dbl = 5;
            Top = dbl;
        }
    }

}
