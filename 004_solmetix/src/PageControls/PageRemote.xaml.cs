using System.Windows;
using System.Windows.Controls;
using solmetix.ViewModel;

namespace solmetix.PageControls
{
    /// <summary>
    /// Interaction logic for PageRemote.xaml
    /// The view of a remote session tab (TabRemote): the rendering plane, the session toolbar and
    /// its panels. It sets the requests that RemoteTask hands to the tab for its view.
    /// </summary>
    public partial class PageRemote : UserControl
    {
        TabRemote _dataContext;

        public PageRemote()
        {
            InitializeComponent();
            Loaded += OnLoaded;
        }

        private void OnLoaded(object sender, RoutedEventArgs args)
        {
            if (DataContext is TabRemote tabRemote)
            {
                _dataContext = tabRemote;
                tabRemote.ArTextSendRequested = () => ButtonArText_Click(ButtonArText, new RoutedEventArgs());
                tabRemote.AutoLoginRequested = ShowAutoLogin;
                tabRemote.OnRefreshSQI = () => ImageSqi.Visibility = tabRemote.SQIVisibility;
                tabRemote.OnRenderSizeRetrieval = () => Dispatcher.Invoke(() => new System.Drawing.Size((int)Plane.ActualWidth, (int)Plane.ActualHeight));
                // zoom in, out, to fit and to original, and a new remote resolution: the plane sizes
                // the picture (scale 0 fits it)
                tabRemote.ZoomOptionChanged = () => Dispatcher.Invoke(() =>
                {
                    Plane.SetVideoResolution(tabRemote.Resolution.Width, tabRemote.Resolution.Height);
                    Plane.Scale(tabRemote.IsZoomToFitChecked() ? 0 : tabRemote.CurrentZoomPercentage / 100);
                });
            }
        }

        /// <summary>
        /// Zoom to fit scales the remote picture to the plane's size.
        /// </summary>
        private void Plane_SizeChanged(object sender, SizeChangedEventArgs args)
        {
            if (DataContext is TabRemote tabRemote)
            {
                tabRemote.VideoWndWidth = args.NewSize.Width;
                tabRemote.VideoWndHeight = args.NewSize.Height;
            }
        }

        private void ButtonArText_Click(object sender, RoutedEventArgs args)
        {
            _dataContext?.CommandAction.Execute(CommandActions.SosArTextSend);
        }

        /// <summary>
        /// Opens the auto-login prompt for the account of the remote logon screen; its OK and Cancel
        /// send RSAutoLoginConfirm and RSAutoLoginCancel.
        /// </summary>
        private void ShowAutoLogin(string accountName)
        {
            _dataContext.OSCAccountName = accountName;
            _dataContext.ShowAutoLogin = Visibility.Visible;
        }
    }
}
