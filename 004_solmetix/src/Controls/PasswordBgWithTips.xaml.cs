/*
 * User control with bindable BackgroundTips and Text dependency properties; BackgroundTips
 * defaults to "Background tips" and Text to empty. TextBox_TextChanged copies
 * NativeTextBox.Password into Text each time it runs. Text therefore mirrors the password box.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using solmetix.Log;

namespace solmetix.Controls
{
    /// <summary>
    /// Interaction logic for PasswordBgWithTips.xaml
    /// </summary>
    public partial class PasswordBgWithTips : UserControl, ILogSource
    {
        public static readonly DependencyProperty BackgroundTipsProperty = DependencyProperty.Register("BackgroundTips", typeof(string),
           typeof(PasswordBgWithTips), new PropertyMetadata("Background tips"));

        public static readonly DependencyProperty TextProperty = DependencyProperty.Register("Text", typeof(string),
           typeof(PasswordBgWithTips), new PropertyMetadata(""));

        public PasswordBgWithTips()
        {
            InitializeComponent();
        }

        public string ModuleName
        {
            get { return "TextBoxWithBgTips"; }
        }

        public event EventHandler Clicked;

        public string BackgroundTips
        {
            get { return (string)this.GetValue(BackgroundTipsProperty); }
            set { this.SetValue(BackgroundTipsProperty, value); }
        }

        public string Text
        {
            get { return (string)this.GetValue(TextProperty); }
            set { this.SetValue(TextProperty, value); }
        }

        private void TextBox_TextChanged(object sender, RoutedEventArgs e)
        {
            // Copying runs one way only: this handler writes the box's password into Text, and
            // nothing here writes Text back into the box.
            Text = NativeTextBox.Password;
        }
    }
}
