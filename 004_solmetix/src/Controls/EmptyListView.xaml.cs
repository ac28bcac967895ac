using System.Windows;
using System.Windows.Controls;

namespace solmetix.Controls
{
    /// <summary>
    /// Interaction logic for EmptyListView.xaml
    /// What a list shows when it has no item: a message and an optional "add new" button, whose
    /// click is raised as Click with this control as sender.
    /// </summary>
    public partial class EmptyListView : UserControl
    {
        public static readonly DependencyProperty MessageProperty = DependencyProperty.Register("Message", typeof(string),
           typeof(EmptyListView), new PropertyMetadata("", (obj, args) => ((EmptyListView)obj).TextBlockMessage.Text = args.NewValue as string));

        public static readonly DependencyProperty ButtonTextProperty = DependencyProperty.Register("ButtonText", typeof(string),
           typeof(EmptyListView), new PropertyMetadata("", (obj, args) => ((EmptyListView)obj).ButtonAddNew.Text = args.NewValue as string));

        public EmptyListView()
        {
            InitializeComponent();
        }

        public event RoutedEventHandler Click;

        public string Message
        {
            get { return (string)this.GetValue(MessageProperty); }
            set { this.SetValue(MessageProperty, value); }
        }

        public string ButtonText
        {
            get { return (string)this.GetValue(ButtonTextProperty); }
            set { this.SetValue(ButtonTextProperty, value); }
        }

        public void ShowAddNewButton(bool show)
        {
            ButtonAddNew.Visibility = show ? Visibility.Visible : Visibility.Collapsed;
        }

        private void ButtonAddNew_Click(object sender, RoutedEventArgs e)
        {
            Click?.Invoke(this, new RoutedEventArgs());
        }
    }
}
