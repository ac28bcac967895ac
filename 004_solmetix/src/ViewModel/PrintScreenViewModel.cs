/*
 * Holds state for a full-page dialog with a fixed 590 by 480 popup: a loading image, a
 * passive-mode flag, and WParam, LParam and IsSysMenu kept as plain auto-properties that raise no
 * change notification, so bindings to them don't refresh when they change later.
 */
namespace solmetix.ViewModel
{
    using System.Windows.Media.Imaging;

    public class PrintScreenViewModel : FullPageDialogViewModel
    {
        #region Property

        BitmapImage _LoadingImg;
        public override bool IsShowControl
        {
            get => base.IsShowControl;
            set => base.IsShowControl = value;
        }

        public BitmapImage LoadingImg
        {
            get => _LoadingImg;
            set => SetProperty(ref _LoadingImg, value);
        }

        bool _passiveMode;
        public bool PassiveMode
        {
            get => _passiveMode;
            set => SetProperty(ref _passiveMode, value);
        }

        public uint WParam { get; set; }
        public uint LParam { get; set; }

        public bool IsSysMenu { get; set; }

        #endregion Property

        public PrintScreenViewModel()
        {
            PopupWidth = 590;
            PopupHeight = 480;
        }
    }
}
