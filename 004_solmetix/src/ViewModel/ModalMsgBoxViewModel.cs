/*
 * Backs a full-page modal message box with these parts: a title, a description, an optional link,
 * an optional single-line or wrapping input box, an optional checkbox, up to three buttons, and an
 * inner section with its own message, link, button, loading image and error text. Most values are
 * fields set through SetProperty, but the layout switches are plain auto-properties and report no
 * change after binding. InputText accepts a new value only within InputTextLimitation characters,
 * and InputBackgroundTips shows its tip only while InputText is empty.
 */
using CommunityToolkit.Mvvm.ComponentModel;
using System.Windows;
using System.Windows.Media;

namespace solmetix.ViewModel
{
    public class ModalMsgBoxViewModel : FullPageDialogViewModel
    {
        /// <summary>
        /// To fill the serial number for identification
        /// </summary>
        public string UIKey { get; set; } = string.Empty;

        private string _MessageBoxTitle = string.Empty;
        private string _MessageBoxDescription = string.Empty;
        private bool _isAlert;
        private string _messageBoxLink = string.Empty;
        private string _messageBoxLinkDisplayName = string.Empty;

        /// <summary>
        /// Starts as null, so InputBackgroundTips shows its tip until text is entered.
        /// </summary>
        private string _inputText;
        private string _inputHint = string.Empty;
        private string _inputBackgroundTips = string.Empty;

        /// <summary>
        /// To control the visibiltiy if widget of InputText
        /// </summary>
        public Visibility InputTextBoxVisibility { get; set; } = Visibility.Collapsed;
        /// <summary>
        /// Default height for a single-line box; InputTextMargin pairs NoWrap with no vertical
        /// padding.
        /// </summary>
        public double InputBoxHeight { get; set; } = 34;
        public TextWrapping InputTextWrapping { get; set; } = TextWrapping.NoWrap;
        public VerticalAlignment InputVerticalAlignment { get; set; } = VerticalAlignment.Center;

        /// <summary>
        /// Each button's label and command parameter start as the same word but are stored
        /// separately, so relabeling a button leaves its parameter unchanged.
        /// </summary>
        private string _btn1Description = "OK";
        private string _btn1CommandParameter = "OK";
        private bool _button1Enable = true;
        // Cancel
        private string _btn2Description = "Cancel";
        private string _btn2CommandParameter = "Cancel";
        private bool _button2Enable = true;
        // Extra
        private string _btn3Description = "Extra"; 
        private string _btn3CommandParameter = "Extra";
        private bool _button3Enable = true;

        /// <summary>
        /// Only the third button is collapsed by default; Button1Visibility and Button2Visibility
        /// start as Visible, the enum's zero value.
        /// </summary>
        public Visibility Button3Visibility { get; set; }  = Visibility.Collapsed;
        public bool AllowSubmitEmpty { get; set; } = true;

        public ModalMsgBoxViewModel()
        {
        }
        public string MessageBoxTitle
        {
            get { return _MessageBoxTitle; }
            set { SetProperty(ref _MessageBoxTitle, value); }
        }

        public string MessageBoxDescript
        {
            get { return _MessageBoxDescription; }
            set { SetProperty(ref _MessageBoxDescription, value); }
        }

        public bool IsAlert
        {
            get { return _isAlert; }
            set { SetProperty(ref _isAlert, value); }
        }

        public string MessageBoxLink
        {
            get { return _messageBoxLink; }
            set { SetProperty(ref _messageBoxLink, value); }
        }

        public string MessageBoxLinkDisplayName
        {
            get { return _messageBoxLinkDisplayName; }
            set { SetProperty(ref _messageBoxLinkDisplayName, value); }
        }
        /// <summary>
        /// if Message has input control, this value shows
        /// </summary>
        public string InputText
        {
            get { return _inputText; }
            set { 
                // A value is stored only when it differs, InputTextLimitation is positive and the
                // length fits. For example, with a limit of 10 an 11-character string is dropped
                // and the old text stays.
                if(_inputText != value && InputTextLimitation > 0 && value.Length <= InputTextLimitation )
                {
                    _inputText = value;
                    OnPropertyChanged("InputText");
                    // InputBackgroundTips depends on InputText, so it is reported too.
                    OnPropertyChanged("InputBackgroundTips");
                }
            }
        }

        public string InputHint
        {
            get { return _inputHint; }
            set { SetProperty(ref _inputHint, value); }
        }

        public string InputBackgroundTips
        {
            get {
                // The tip shows only while the box is empty; after typing "a", the getter returns
                // an empty string.
                if(string.IsNullOrEmpty(InputText))
                    return _inputBackgroundTips;
                return string.Empty;
            }
            set {
                SetProperty(ref _inputBackgroundTips, value);
            }
        }

        /// <summary>
        /// Zero by default, which makes the InputText setter reject every value until a positive
        /// limit is set.
        /// </summary>
        public int InputTextLimitation { set; get; }

        public Thickness InputTextMargin 
        {
            get
            {
                // Wrapping text gets 8 units of padding at the top and bottom; single-line text
                // gets none vertically and relies on InputVerticalAlignment, which defaults to
                // Center.
                if( InputTextWrapping == TextWrapping.NoWrap )
                {
                    return new Thickness(12, 0, 12, 0);
                }
                else
                {
                    return new Thickness(12, 8, 12, 8);
                }
            }
        }

        public string CheckBoxText { set; get; }
        public bool IsChecked { set; get; }
        /// <summary>
        /// Derived from CheckBoxText, which raises no change, so it reflects the text set before
        /// binding.
        /// </summary>
        public Visibility CheckBoxVisibility
        {
            get
            {
                if (!string.IsNullOrEmpty(CheckBoxText))
                    return Visibility.Visible;
                return Visibility.Collapsed;
            }
        }
        
        public string Button1Description
        {
            get { return _btn1Description; }
            set { SetProperty(ref _btn1Description, value); }
        }

        public string Button1CommandParameter
        {
            get { return _btn1CommandParameter; }
            set { SetProperty(ref _btn1CommandParameter, value);  }
        }

        public bool Button1Enable
        {
            get { return _button1Enable; }
            set { SetProperty(ref _button1Enable, value); }
        }

        /// <summary>
        /// No initializer, so it starts as Visible, as does Button2Visibility.
        /// </summary>
        public Visibility Button1Visibility { set; get; }

        public string Button2Description
        {
            get { return _btn2Description; }
            set { SetProperty(ref _btn2Description, value);  }
        }

        public string Button2CommandParameter
        {
            get { return _btn2CommandParameter; }
            set { SetProperty(ref _btn2CommandParameter, value); }
        }

        public bool Button2Enable
        {
            get { return _button2Enable; }
            set { SetProperty(ref _button2Enable, value); }
        }

        public Visibility Button2Visibility { set; get; }

        public string Button3Description
        {
            get { return _btn3Description; }
            set { SetProperty(ref _btn3Description, value); }
        }

        public string Button3CommandParameter
        {
            get { return _btn3CommandParameter; }
            set { SetProperty(ref _btn3CommandParameter, value); }
        }

        public bool Button3Enable
        {
            get { return _button3Enable; }
            set { SetProperty(ref _button3Enable, value); }
        }

        /// 中間放list，說明文字，WIP，按鈕action
        /// <summary>
        /// Inner message
        /// </summary>
        private Visibility _innerMsgVisibility = Visibility.Collapsed;
        private string _innerMessage = string.Empty;
        private string _innerLink = string.Empty;
        private string _innerLinkDisplayName = string.Empty;
        private string _buttonInnerDescription = string.Empty;
        private string _buttonInnerCommandParameter = string.Empty;

        /// <summary>
        /// The inner loading image and the inner error text both start collapsed.
        /// </summary>
        private Visibility _imageInnerLoadingVisibility = Visibility.Collapsed;
        private bool _buttonInnerEnable = true;
        private string _innerErrorMsg = string.Empty;
        private Visibility _innerErrorMsgVisibility = Visibility.Collapsed;
        /// <summary>
        /// The error color starts as a fully transparent brush with alpha 0.
        /// </summary>
        private Brush _innerErrorMsgColor = new SolidColorBrush(Color.FromArgb(0, 0, 0, 0));
        public Visibility InnerMsgVisibility
        {
            get { return _innerMsgVisibility; }
            set { SetProperty(ref _innerMsgVisibility, value); }
        }

        public string InnerMessage
        {
            get { return _innerMessage; }
            set { SetProperty(ref _innerMessage, value); }
        }

        public string InnerLink
        {
            get { return _innerLink; }
            set { SetProperty(ref _innerLink, value); }
        }

        public string InnerLinkDisplayName
        {
            get { return _innerLinkDisplayName; }
            set { SetProperty(ref _innerLinkDisplayName, value); }
        }

        public string ButtonInnerDescription
        {
            get { return _buttonInnerDescription; }
            set { SetProperty(ref _buttonInnerDescription, value); }
        }

        public string ButtonInnerCommandParameter
        {
            get { return _buttonInnerCommandParameter; }
            set { SetProperty(ref _buttonInnerCommandParameter, value); }
        }

        public Visibility ImageInnerLoadingVisibility
        {
            get { return _imageInnerLoadingVisibility; }
            set { SetProperty(ref _imageInnerLoadingVisibility, value); }
        }

        public bool ButtonInnerEnable
        {
            get { return _buttonInnerEnable; }
            set { SetProperty(ref _buttonInnerEnable, value); }
        }

        public Visibility ButtonInnerVisibility
        {
            get { return _buttonInnerVisibility; }
            set { SetProperty(ref _buttonInnerVisibility, value); }
        }

        /// <summary>
        /// No initializer, so the inner button starts Visible, unlike the other inner elements.
        /// </summary>
        private Visibility _buttonInnerVisibility;

        public string InnerErrorMsg
        {
            get { return _innerErrorMsg; }
            set { SetProperty(ref _innerErrorMsg, value); }
        }

        public Visibility InnerErrorMsgVisibility
        {
            get { return _innerErrorMsgVisibility; }
            set { SetProperty(ref _innerErrorMsgVisibility, value); }
        }

        public Brush InnerErrorMsgColor
        {
            get { return _innerErrorMsgColor; }
            set { SetProperty(ref _innerErrorMsgColor, value); }
        }
    }
}
