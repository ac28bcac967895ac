/*
 * Displays a bar holding two bindable strings, Text and LinkText, and turns the click handled by
 * Button_Click into its own Click event.
 */
using System.Windows;
using System.Windows.Controls;

namespace solmetix.Controls
{
    /// <summary>
    /// Interaction logic for MaintainceBar.xaml
    /// </summary>
    public partial class MaintainceBar : UserControl
    {
        /// <summary>
        /// This is a plain CLR event, not a routed one. Listeners must subscribe to it directly,
        /// and they receive this control as sender.
        /// </summary>
        public event RoutedEventHandler Click;

        public static readonly DependencyProperty TextProperty =
            DependencyProperty.Register("Text", typeof(string), typeof(MaintainceBar));

        public string Text
        {
            get { return (string)GetValue(TextProperty); }
            set { SetValue(TextProperty, value); }
        }

        public static readonly DependencyProperty LinkTextProperty =
            DependencyProperty.Register("LinkText", typeof(string), typeof(MaintainceBar));

        public string LinkText
        {
            get { return (string)GetValue(LinkTextProperty); }
            set { SetValue(LinkTextProperty, value); }
        }

        public MaintainceBar()
        {
            InitializeComponent();
        }

        /// <summary>
        /// With no subscribers the click is dropped. Otherwise it is re-raised with a fresh
        /// RoutedEventArgs.
        /// </summary>
        private void Button_Click(object sender, RoutedEventArgs e)
        {
            if (this.Click != null)
            {
                this.Click(this, new RoutedEventArgs());
            }
        }
    }
}
