using System;
using System.Windows;
using System.Windows.Interop;
using System.Windows.Media;
using solmetix.Flows;
using solmetix.ViewModel;

namespace solmetix
{
    /// <summary>
    /// A window of a client process whose content is one tab view model. Once it has a handle it
    /// asks for its view model: a stand-alone window has its task build and bind the model at once,
    /// any other asks the hub (Request4UITemplate) for a tab that hosts this handle, and the task
    /// binds the model when the hub answers. Either way the model arrives through AssignViewModel.
    /// </summary>
    public class BaseAttachableWnd : WindowBase
    {
        private readonly UITemplate _uiTemplate;
        private readonly BgTask _bgTask;
        private readonly string _parentTabUIKey;
        private readonly bool _nextToSelectedTab;
        private readonly bool _forceNewTab;

        public BaseAttachableWnd(UITemplate uiId, BgTask bgTask = null, bool standAlone = false, string parentTabUIKey = "", bool nextToSelectedTab = false, bool forceNewTab = false, bool transparentBackground = false)
        {
            _uiTemplate = uiId;
            _bgTask = bgTask;
            _parentTabUIKey = parentTabUIKey;
            _nextToSelectedTab = nextToSelectedTab;
            _forceNewTab = forceNewTab;
            StandAloneWindow = standAlone;

            if (transparentBackground)
            {
                WindowStyle = WindowStyle.None;
                AllowsTransparency = true;
                Background = Brushes.Transparent;
            }

            Loaded += OnLoaded;
            SourceInitialized += OnSourceInitialized;
        }

        /// <summary>
        /// The window's native handle, set once the window has one; the hub and the tasks find the
        /// window by it.
        /// </summary>
        public IntPtr HWND { get; private set; } = IntPtr.Zero;

        public bool StandAloneWindow { get; private set; }

        /// <summary>
        /// Where the window is to appear (a saved placement); empty leaves the placement to WPF.
        /// </summary>
        public Rect ExpectedShowRect { get; set; } = Rect.Empty;

        public virtual ResizeMode StResizeMode
        {
            get => ResizeMode;
            set => ResizeMode = value;
        }

        public override string ModuleName => "AttachableWnd";

        /// <summary>
        /// Shows the tab view model bound to this window.
        /// </summary>
        public virtual void AssignViewModel(ITabBase tabVM)
        {
            DataContext = tabVM;
        }

        private void OnSourceInitialized(object sender, EventArgs args)
        {
            SourceInitialized -= OnSourceInitialized;
            if (!ExpectedShowRect.IsEmpty)
            {
                Left = ExpectedShowRect.Left;
                Top = ExpectedShowRect.Top;
                Width = ExpectedShowRect.Width;
                Height = ExpectedShowRect.Height;
            }
            HWND = new WindowInteropHelper(this).Handle;
            if (_bgTask == null)
                return;

            if (StandAloneWindow)
                _bgTask.CreateAndBindModel((int)_uiTemplate, HWND, Guid.NewGuid().ToString("N").Substring(0, 8), true);
            else
                _bgTask.Request4UITemplate((int)_uiTemplate, Title, HWND, _parentTabUIKey, _nextToSelectedTab, _forceNewTab);
        }
    }
}
