/*
 * Runs a looping loading animation for a full-page dialog by swapping LoadingImg through 16
 * theme-dependent frames on a background task. Setting IsShowControl to true starts the loop, and
 * false sets a stop flag that the loop checks after each 100 ms frame; Dispose sets the same flag.
 * Frames are reloaded only when the detected theme differs from the one last loaded.
 * MessageVisibility also switches DialogBgColor between the Popup.Background resource and a fully
 * transparent brush.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Media;

namespace solmetix.ViewModel
{
    public class LoadingAnimationViewModel : FullPageDialogViewModel, IDisposable
    {
        private bool _isShowControl;

        private DrawingImage _LoadingImg;
        // 用來控制 LoadingShape 的動畫是否要暫停, _animationImages 是用來保存製作 LoadingShape 動畫的 16 張素材
        private List<DrawingImage> _animationImages = new List<DrawingImage>();

        // 去控制 readyMsgUI 的底色
        private SolidColorBrush _bgColor = new SolidColorBrush(Color.FromArgb(0, 0, 0, 0));
        /// <summary>
        /// Shared by the UI thread and the animation task; the loop ends after the frame during
        /// which this becomes true.
        /// </summary>
        private bool _stopAnimation = false;
        private string _message = string.Empty;
        // 用來保存 readyMsgUI 是否可見
        private Visibility _messageVisibility = Visibility.Collapsed;
        /// <summary>
        /// The running loop. A new one starts only if none exists or the last one has completed, so
        /// two loops never run from this instance at once.
        /// </summary>
        private Task _animationTask;
        /// <summary>
        /// The theme the frames were last loaded for; it stays null until the first start, which
        /// forces the first load.
        /// </summary>
        private bool? _isLightTheme = null;
        public LoadingAnimationViewModel()
        {
        }

        public void Dispose()
        {
            _stopAnimation = true;
        }

        public override bool IsShowControl
        {
            set
            {
                // Only a real change acts, so setting true twice does not start a second loop.
                if (value != IsShowControl)
                {
                    if (value)
                        StartAnimation();
                    else
                        _stopAnimation = true;
                    SetProperty(ref _isShowControl, value, "IsShowControl");
                }
            }
            get => _isShowControl;
        }
        /// <summary>
        /// To display an image of a loading state
        /// </summary>
        public DrawingImage LoadingImg
        {
            set
            {
                SetProperty(ref _LoadingImg, value);
            }
            get => _LoadingImg;
        }
        /// <summary>
        /// 用來保存製作 LoadingShape 動畫的 16 張素材
        /// </summary>
        public List<DrawingImage> AnimationImages => _animationImages;
        /// <summary>
        /// WorkInProgress變透明或可見
        /// </summary>
        public Visibility AnimationVisibility { get; set; }
        /// <summary>
        /// 调整MessageRoot底部背景颜色
        /// </summary>
        public SolidColorBrush DialogBgColor
        {
            get { return _bgColor; }
            set { SetProperty(ref _bgColor, value, "DialogBgColor"); }
        }
        /// <summary>
        /// 底部訊息文字說明
        /// </summary>
        public string Message
        {
            set { SetProperty(ref _message, value); }
            get { return _message; }
        }
        /// <summary>
        /// MessageRoot 部分的顯示模式
        /// </summary>
        public Visibility MessageVisibility
        {
            get { return _messageVisibility; }
            set
            {
                SetProperty(ref _messageVisibility, value);
                if (value == Visibility.Visible)
                    DialogBgColor = Application.Current.Resources["Popup.Background"] as SolidColorBrush;
                else
                    DialogBgColor = new SolidColorBrush(Color.FromArgb(0, 0, 0, 0));
            }
        }
        private void StartAnimation()
        {
            _stopAnimation = false;
            // If the previous loop is still running, for example when the control is hidden and
            // shown again within 100 ms, clearing the flag above lets that loop go on without a
            // restart.
            if( ( _animationTask?.IsCompleted) ?? true )
            {
                // The light theme is detected when the first merged dictionary's source contains
                // DefaultTheme.
                bool isLight = Application.Current.Resources.MergedDictionaries[0].Source.OriginalString.Contains("DefaultTheme");
                if ( _isLightTheme != isLight || !_isLightTheme.HasValue)
                {
                    _isLightTheme = isLight;
                    InitAnimation();
                }

                _stopAnimation = false;
                _animationTask = Task.Run(async () =>
                {
                    int idx = 0;
                    do
                    {
                        // Runs on a thread-pool task and sets LoadingImg from there. idx wraps
                        // after the last frame, so 16 frames cycle through indices 0 to 15.
                        LoadingImg = this.AnimationImages[idx++];
                        if (idx >= AnimationImages.Count)
                            idx = 0;
                        await Task.Delay(100);
                    }
                    while (!_stopAnimation);
                });
            }
        }

        private void InitAnimation()
        {
            AnimationImages.Clear();
            // Looks up resources loading01 to loading16; a resource of another type is added as
            // null.
            for (int i = 1; i <= 16; i++)
            {
                var di = Application.Current.FindResource($"loading{i:00}") as DrawingImage;
                AnimationImages.Add(di);
                if (i == 1)
                    LoadingImg = di;
            }
        }
    }
}
