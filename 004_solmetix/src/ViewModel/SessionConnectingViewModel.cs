/*
 * Drives the "connecting" overlay shown while a remote session starts. It shows an OS icon and
 * computer name derived from the device type, plus an optional message on a popup background.
 * While the control is shown, it cycles sixteen loading frames on a background task. Setting
 * IsShowControl to true starts the animation, and Dispose sets a flag that ends the loop after its
 * current frame.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Media;
using solmetix.Iris;
using solmetix.Utilities;

namespace solmetix.ViewModel
{
    public class SessionConnectingViewModel : OSCViewBase, IDisposable
    {
        private Brush _backgroundColor = new SolidColorBrush(Color.FromRgb(6, 50, 127)); //0 darkblue
        private DEV_TYPE _os = DEV_TYPE.DEV_TYPE_WINDOWS;
        private ImageSource _osIcon;
        private Visibility _osIconVisibility = Visibility.Collapsed;
        private string _computerName = string.Empty;
        private Visibility _computerNameVisibility = Visibility.Collapsed;
        private DrawingImage _LoadingImg;
        private List<DrawingImage> _animationImages = new List<DrawingImage>();
        private bool _stopAnimation;
        private Task _animationTask;
        private SolidColorBrush _bgColor = new SolidColorBrush(Color.FromArgb(0, 0, 0, 0));
        private string _message = string.Empty;
        private Visibility _messageVisibility = Visibility.Collapsed;

        public SessionConnectingViewModel()
        {
            // Frames are looked up by key "loading01" through "loading16"; a missing or
            // non-DrawingImage resource adds null.
            for (var i=1; i<=16; i++)
            {
                var img = Application.Current.FindResource(string.Format("loading{0:00}", i)) as DrawingImage;
                this.AnimationImages.Add(img);
            }
        }

        /// <summary>
        /// Only stops the animation loop; the loop notices the flag after its current 100 ms delay.
        /// </summary>
        public void Dispose()
        {
            _stopAnimation = true;
        }

        public override bool IsShowControl
        {
            get
            {
                return base.IsShowControl;
            }
            set
            {
                if (value != base.IsShowControl)
                {
                    base.IsShowControl = value;
                    // Hiding the control does not stop the animation; only Dispose does.
                    if (value)
                    {
                        StartAnimation();

                    }
                }
            }
        }

        public Brush BackgroundColor
        {
            get { return _backgroundColor; }
            set { SetProperty(ref _backgroundColor, value); }
        }

        public DEV_TYPE OS
        {
            get { return _os; }
            set
            {
                SetProperty(ref _os, value);
                SetOSIcon();
            }
        }

        public ImageSource OSIcon
        {
            get { return _osIcon; }
            set { SetProperty(ref _osIcon, value); }
        }


        public Visibility OSIconVisibility
        {
            get { return _osIconVisibility; }
            set { SetProperty(ref _osIconVisibility, value); }
        }

        public string ComputerName
        {
            get { return _computerName; }
            set { SetProperty(ref _computerName, value); }
        }


        public Visibility ComputerNameVisibility
        {
            get { return _computerNameVisibility; }
            set { SetProperty(ref _computerNameVisibility, value); }
        }

        public DrawingImage LoadingImg
        {
            get { return _LoadingImg; }
            set { SetProperty(ref _LoadingImg, value); }
        }

        public List<DrawingImage> AnimationImages
        {
            get { return _animationImages; }
        }

        public Visibility AnimationVisibility { get; set; }

        public SolidColorBrush DialogBgColor
        {
            get { return _bgColor; }
            set { SetProperty(ref _bgColor, value); }
        }

        public string Message
        {
            get { return _message; }
            set { SetProperty(ref _message, value); }
        }

        public Visibility MessageVisibility
        {
            get { return _messageVisibility; }
            set
            {
                SetProperty(ref _messageVisibility, value);
                if (value == Visibility.Visible)
                {
                    // A visible message gets the theme's popup background; otherwise the dialog
                    // background is fully transparent.
                    DialogBgColor = Application.Current.Resources["Popup.Background"] as SolidColorBrush;
                }
                else
                {
                    DialogBgColor = new SolidColorBrush(Color.FromArgb(0, 0, 0, 0));
                }
            }
        }

        private void StartAnimation()
        {
            // A new loop starts only when none exists or the previous one has finished, so
            // repeated shows don't stack loops.
            if ((_animationTask?.IsCompleted != false))
            {
                _animationTask = Task.Run(async () =>
                {
                    var idx = 0;
                    // The do-while shows at least one frame before it checks the stop flag, then
                    // wraps from the last frame back to the first. The frames advance every 100
                    // ms, about 1.6 s per cycle.
                    do
                    {
                        LoadingImg = AnimationImages[idx++];
                        if (idx >= AnimationImages.Count)
                        {
                            idx = 0;
                        }
                        await Task.Delay(100);
                    }
                    while (!_stopAnimation);
                });
            }
        }

        private void SetOSIcon()
        {
            // UpdateOSIcon(OS) runs first because the ViewBackground and ViewIcon values read
            // below are taken after it.
            UpdateOSIcon(OS);
            BackgroundColor = new SolidColorBrush(ViewBackground);

            // With no icon key or an unknown OS, both the icon and the computer name are hidden
            // together.
            if (string.IsNullOrEmpty(ViewIcon) || (OS == DEV_TYPE.DEV_TYPE_UNKNOWN))
            {
                OSIconVisibility = Visibility.Collapsed;
                ComputerNameVisibility = Visibility.Collapsed;
            }
            else
            {
                OSIcon = Application.Current.FindResource(ViewIcon) as DrawingImage;
                OSIconVisibility = Visibility.Visible;
                ComputerNameVisibility = Visibility.Visible;
            }
        }
    }
}
