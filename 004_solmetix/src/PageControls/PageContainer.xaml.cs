/*
 * Hosts an external native window inside a tab page. When the control loads with a TabContainer
 * view model, it subscribes to the view model's PropertyChanged and OnThemeRefresh events. It then
 * embeds the handle in HWNDAttached into a WndContainer, which it places as the child of
 * borderMain. After that, the view model drives the page through IsWndAttached (true embeds the
 * window, false removes and disposes the container) and through IsFullScreen (which sets the
 * border margin). The fields _wndContainer and _hwnd record what is currently hosted and are
 * shared by attach, detach and unload. On unload the subscriptions are removed and the container
 * is disposed on the application dispatcher.
 */
using System;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;

using Microsoft.Web.WebView2.Core;
using Microsoft.Web.WebView2.Wpf;

using solmetix.Controls;
using solmetix.Flows;
using solmetix.Log;
using solmetix.ViewModel;

using solmetix.definitions;
using solmetix.Utilities;
using System.Threading.Tasks;
using System.Management;

namespace solmetix.PageControls
{
    /// <summary>
    /// Interaction logic for PageContainer.xaml
    /// </summary>
    public partial class PageContainer : UserControl, ILogSource
    {
        /// <summary>
        /// Fixed module name that this control passes to every CLogger call.
        /// </summary>
        public string ModuleName { get { return "PageContainer"; } }

        /// <summary>
        /// Copied from the view model's UIKey on load; it stays empty until then.
        /// </summary>
        public string UIKey { get; set; }

        /// <summary>
        /// Handle currently hosted in _wndContainer, or zero when nothing is attached. AttachWnd
        /// compares against it so that a repeated attach of the same window does nothing.
        /// </summary>
        nint _hwnd = IntPtr.Zero;

        #region UI Objects
        WndContainer? _wndContainer = null;
        #endregion //UI Objects

        public PageContainer()
        {
            InitializeComponent();
            this.UIKey = "";

            // Loaded and Unloaded can fire more than once as the control enters and leaves the
            // visual tree, so both handlers are written to be repeatable.
            this.Loaded += new RoutedEventHandler(OnLoaded);
            this.Unloaded += new RoutedEventHandler(OnUnloaded);
        }

        #region Event Handlers

        void OnLoaded(object sender, RoutedEventArgs args)
        {
            if (this.DataContext is TabContainer viewModel)
            {
                // Keys with this prefix get no logging, no subscriptions and no attach at all.
                if(viewModel.UIKey.StartsWith("ASpecialKeyForDraggingWindow"))
                    return;

                CLogger.LOG_INFO(ModuleName, "PageContainer.OnLoaded()=>hwnd={0,8:X},valid:{3},tab={1,8:X},UIKey={2}"
                    , (int)viewModel.HWNDAttached
                    , (int)viewModel.HWNDTabWin
                    , viewModel.UIKey
                    , Win32.IsWindow(viewModel.HWNDAttached) ? 1 : 0);
                this.UIKey = viewModel.UIKey;

                // watch IsWndAttached
                viewModel.PropertyChanged -= OnViewModelPropertyChanged;
                // Removing before adding keeps exactly one subscription when Loaded fires again
                // for the same view model.
                viewModel.PropertyChanged += OnViewModelPropertyChanged;

                // Removal with a newly built delegate works because delegates compare equal by
                // target and method.
                viewModel.OnThemeRefresh -= new Action(RefreshTheme);
                viewModel.OnThemeRefresh += new Action(RefreshTheme);

                // The handler must be subscribed before this assignment, because setting
                // IsWndAttached to true raises PropertyChanged, which reaches
                // OnViewModelPropertyChanged and calls AttachWnd. When the flag is already true,
                // no change notification would fire, so the attach is done directly.
                if (viewModel.IsWndAttached == false)
                    viewModel.IsWndAttached = true; // Cause side effect to attach wnd.
                else
                    AttachWnd(viewModel.HWNDAttached);
            }
        }

        /// <summary>
        /// Reacts only to IsWndAttached and IsFullScreen from a TabContainer sender; all other
        /// properties are ignored.
        /// </summary>
        void OnViewModelPropertyChanged(object? sender, PropertyChangedEventArgs args)
        {
            if (sender is TabContainer tbContainer)
            {
                if (args.PropertyName == "IsWndAttached")
                {
                    if (tbContainer.IsWndAttached == true)
                    {
                        AttachWnd(tbContainer.HWNDAttached);

                        Dispatcher.BeginInvoke(new Func<Task>(async () =>
                        {
                        }), System.Array.Empty<object>());
                    }
                    else // Detach
                    {
                        // Reached when IsWndAttached becomes false. DetachWnd disposes the
                        // container, so a later attach builds a new one.
                        DetachWnd(tbContainer.HWNDAttached);
                    }
                }
                else if (args.PropertyName == "IsFullScreen")
                {
                    if (tbContainer.IsFullScreen == true)
                    {
                        // When full screen, remove all margins, no border.
                        borderMain.Margin = new Thickness(0, 0, 0, 0);
                    }
                    else
                    {
                        // When normal, reset the border margin.
                        borderMain.Margin = new Thickness(2, 0, 2, 2);
                    }
                }
            }
        }

        async void OnUnloaded(object sender, RoutedEventArgs args)
        {
            CLogger.LOG_INFO(ModuleName, "container.OnUnloaded()", System.Array.Empty<object>());

            if (this.DataContext is TabContainer viewModel)
            {
                CLogger.LOG_INFO(ModuleName, "container.OnUnloaded({0}),tab={1,8:X},hwnd={2,8:X}", 
                    viewModel.UIKey, (int)viewModel.HWNDTabWin, (int)_hwnd);

                // Pairs with the subscriptions in OnLoaded, so an unloaded page stops reacting to
                // the view model.
                viewModel.PropertyChanged -= OnViewModelPropertyChanged;
                viewModel.OnThemeRefresh -= new Action(RefreshTheme);
            }

            // Dispose the window container in app UI thread.
            await System.Windows.Application.Current.Dispatcher.BeginInvoke(new Action(() =>
            {
                // The container is taken out of the border before it is disposed, so the visual
                // tree no longer refers to it.
                if (this.borderMain.Child is WndContainer)
                    this.borderMain.Child = null;
                _wndContainer?.Dispose();
                _wndContainer = null;
                // Clearing _hwnd means a later AttachWnd with the same handle creates a new
                // container instead of returning early.
                _hwnd = IntPtr.Zero;
            }), System.Array.Empty<object>());
        }
        #endregion // Event Handlers

        /// <summary>
        /// This function is to embed a remote session window inside the host tab.
        /// </summary>
        /// <param name="hwnd"></param>
        void AttachWnd(nint hwnd)
        {
            CLogger.LOG_DEBUG(ModuleName, "Attaching++");
            if (IntPtr.Zero == hwnd)
            {
                CLogger.LOG_INFO(ModuleName, "AttachWnd(): null handle");
                return;
            }
            // Same handle as the one already hosted, so there is nothing to re-create or
            // re-attach.
            if (hwnd == _hwnd) // already attached
            {
                return;
            }
            try
            {
                if (_wndContainer == null)
                {
                    // On first attach the container is created with a 200 by 200 size; later
                    // attaches reuse the same container through AttachWin.
                    double dummySize = 200;
                    _wndContainer = new WndContainer(dummySize, dummySize, hwnd);
                }
                else
                {
                    _wndContainer.AttachWin((int)hwnd);
                }
                this.borderMain.Child = _wndContainer;
                // _hwnd is updated only after the container is in place. If a step fails, the
                // previous value remains and a later attach of the same handle is tried again.
                _hwnd = hwnd;
            }
            catch (Exception e)
            {
                // Failures are logged and not rethrown; the page then stays without the new
                // window.
                CLogger.LOG_ERR(ModuleName, "Attach wnd failed. {0},{1}", e.HResult, e.Message);
            }

            CLogger.LOG_DEBUG(ModuleName, "Attaching--");
        }

        void DetachWnd(nint hwnd)
        {
            CLogger.LOG_DEBUG(ModuleName, "Detaching++");
            // Only a zero handle is rejected. Otherwise the handle is not compared with _hwnd, and
            // whatever WndContainer is hosted gets removed.
            if (IntPtr.Zero == hwnd)
            {
                CLogger.LOG_INFO(ModuleName, "DetachWnd(): null handle");
                return;
            }

            // Only a WndContainer child is removed and disposed; the _wndContainer field and the
            // attached handle are cleared afterwards.
            if (this.borderMain.Child is WndContainer wndContainer)
            {
                this.borderMain.Child = null;
                wndContainer.Dispose();
            }
            _wndContainer = null;
            _hwnd = IntPtr.Zero;

            CLogger.LOG_DEBUG(ModuleName, "Detaching--");
        }

        /// <summary>
        /// Invoked through the view model's OnThemeRefresh event. It asks the TabContainer to
        /// invalidate its menu icons and does nothing when the DataContext is anything else.
        /// </summary>
        public void RefreshTheme()
        {
            if (this.DataContext is TabContainer tb)
            {
                tb.InvalidateMenuIcons();
            }
        }
    }
}
