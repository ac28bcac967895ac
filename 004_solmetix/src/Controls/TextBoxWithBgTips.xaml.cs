using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using solmetix.Log;

namespace solmetix.Controls
{
    /// <summary>
    /// Interaction logic for TextBoxWithBgTips.xaml
    /// A text box, or a password box when IsPassword is set, that shows BackgroundTips as a hint
    /// while it is empty.
    /// </summary>
    public partial class TextBoxWithBgTips : UserControl, ILogSource
    {
        public static readonly DependencyProperty BackgroundTipsProperty = DependencyProperty.Register("BackgroundTips", typeof(string),
           typeof(TextBoxWithBgTips), new PropertyMetadata("", OnBackgroundTipsChanged));

        public static readonly DependencyProperty TextProperty = DependencyProperty.Register("Text", typeof(string),
           typeof(TextBoxWithBgTips), new FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, OnTextChanged));

        public static readonly DependencyProperty IsPasswordProperty = DependencyProperty.Register("IsPassword", typeof(bool),
           typeof(TextBoxWithBgTips), new PropertyMetadata(false, OnIsPasswordChanged));

        public TextBoxWithBgTips()
        {
            InitializeComponent();
        }

        public string ModuleName
        {
            get { return "TextBoxWithBgTips"; }
        }

        public string BackgroundTips
        {
            get { return (string)this.GetValue(BackgroundTipsProperty); }
            set { this.SetValue(BackgroundTipsProperty, value); }
        }

        /// <summary>
        /// The text typed, or in password mode the password as a plain string.
        /// </summary>
        public string Text
        {
            get { return (string)this.GetValue(TextProperty); }
            set { this.SetValue(TextProperty, value); }
        }

        public bool IsPassword
        {
            get { return (bool)this.GetValue(IsPasswordProperty); }
            set { this.SetValue(IsPasswordProperty, value); }
        }

        public bool ReadOnly
        {
            get { return NativeTextBox.IsReadOnly; }
            set { NativeTextBox.IsReadOnly = value; }
        }

        public Brush BorderBrushColor
        {
            get { return InputBorder.BorderBrush; }
            set { InputBorder.BorderBrush = value; }
        }

        /// <summary>
        /// Moves the keyboard focus to whichever input box is shown.
        /// </summary>
        public void FocusOnInput()
        {
            if (IsPassword)
                NativePasswordBox.Focus();
            else
                NativeTextBox.Focus();
        }

        static void OnBackgroundTipsChanged(DependencyObject obj, DependencyPropertyChangedEventArgs args)
        {
            if (obj is TextBoxWithBgTips box)
                box.TipsTextBlock.Text = args.NewValue as string;
        }

        static void OnTextChanged(DependencyObject obj, DependencyPropertyChangedEventArgs args)
        {
            if (obj is TextBoxWithBgTips box)
            {
                string text = args.NewValue as string ?? "";
                if (box.NativeTextBox.Text != text)
                    box.NativeTextBox.Text = text;
                if (box.IsPassword && box.NativePasswordBox.Password != text)
                    box.NativePasswordBox.Password = text;
                box.TipsTextBlock.Visibility = text.Length == 0 ? Visibility.Visible : Visibility.Collapsed;
            }
        }

        static void OnIsPasswordChanged(DependencyObject obj, DependencyPropertyChangedEventArgs args)
        {
            if (obj is TextBoxWithBgTips box)
            {
                bool isPassword = (bool)args.NewValue;
                box.NativeTextBox.Visibility = isPassword ? Visibility.Collapsed : Visibility.Visible;
                box.NativePasswordBox.Visibility = isPassword ? Visibility.Visible : Visibility.Collapsed;
            }
        }

        private void NativeTextBox_TextChanged(object sender, TextChangedEventArgs e)
        {
            if (!IsPassword)
                Text = NativeTextBox.Text;
        }

        private void NativePasswordBox_PasswordChanged(object sender, RoutedEventArgs e)
        {
            if (IsPassword)
                Text = NativePasswordBox.Password;
        }
    }
}
