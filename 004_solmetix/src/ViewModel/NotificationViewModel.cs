/*
 * Backs a full-page notification dialog with a cycling loading image, a message with its own
 * visibility, and a dialog background that follows that visibility. StartAnimation loads the
 * frames from application resources and starts a background loop that swaps LoadingImg until
 * Dispose raises the stop flag. Making the message visible switches the background to the themed
 * popup brush, and hiding it returns to a fully transparent brush.
 */
using System;
using System.Collections.Generic;
using common;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Media;
using solmetix.Utilities;

namespace solmetix.ViewModel
{
    public class NotificationViewModel : FullPageDialogViewModel
    {
        private bool _showLoading;
        private ImageSource _image;
        private DrawingImage _loadingImg;
        private bool _stopAnimation;
        private Task _animationTask;
        private SolidColorBrush _bgColor = new SolidColorBrush(Color.FromArgb(0, 0, 0, 0));

        private List<DrawingImage> _animationImages = new List<DrawingImage>();
        private string _message = string.Empty;
        private Visibility _messageVisibility = Visibility.Collapsed;

        public NotificationViewModel()
        {
        }

        /// <summary>
        /// Only raises the stop flag, and the loop sees it after its current 100 ms delay. Nothing
        /// clears the flag again, so a task started later shows one frame and ends.
        /// </summary>
        public void Dispose()
        {
            _stopAnimation = true;
        }

        public SolidColorBrush DialogBgColor
        {
            get
            {
                return this._bgColor;
            }

            set
            {
                SetProperty(ref this._bgColor, value);
            }
        }

        public bool ShowLoading
        {
            get
            {
                return this._showLoading;
            }

            set
            {
                SetProperty(ref this._showLoading, value);
            }
        }

        public ImageSource Image
        {
            get
            {
                return _image;
            }

            set
            {

                SetProperty(ref this._image, value);
            }
        }

        public DrawingImage LoadingImg
        {
            get
            {
                return this._loadingImg;
            }

            set
            {
                SetProperty(ref this._loadingImg, value);
            }
        }

        public Visibility AnimationVisibility
        {
            get;
            set;
        }

        public void StartAnimation()
        {
            // Keys run from loading01 to loading16, and each call appends all 16 frames to the
            // list again. A resource that is not a DrawingImage is added as null.
            for (int i = 1; i <= 16; i += 1)
            {
                var resourceName = string.Format("loading{0:00}", i);
                var newImage = Application.Current.FindResource(resourceName) as DrawingImage;
                _animationImages.Add(newImage);
            }

            // A task starts only when none exists or the last one has finished, so a second loop
            // is not started while one is running.
            if (_animationTask?.IsCompleted ?? true)
            {
                _animationTask = Task.Run(async () =>
                {
                    int idx = 0;
                    // The index wraps at the frame count. With 16 frames it shows 0 to 15 and then
                    // 0 again, one frame per 100 ms, and it shows at least one frame even if
                    // stopping was already requested.
                    do
                    {
                        LoadingImg = _animationImages[idx++];

                        if (idx >= _animationImages.Count)
                        {
                            idx = 0;
                        }

                        await Task.Delay(100);
                    } while (!_stopAnimation);
                });
            }
        }

        public string Message
        {
            get
            {
                return _message;
            }

            set
            {
                SetProperty(ref _message, value);
            }
        }

        public Visibility MessageVisibility
        {
            get
            {
                return _messageVisibility;
            }

            set
            {
                SetProperty(ref _messageVisibility, value);

                if (value == Visibility.Visible)
                {
                    DialogBgColor = Application.Current.Resources["Popup.Background"] as SolidColorBrush;
                }
                else
                {
                    DialogBgColor = new SolidColorBrush(Color.FromArgb(0, 0, 0, 0));
                }
            }
        }
    }
}
