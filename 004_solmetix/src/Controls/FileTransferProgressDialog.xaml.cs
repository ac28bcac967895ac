/*
 * A user control that only loads its XAML layout and names itself "FTProgress" as a log source;
 * its Loaded handler does nothing.
 */
using System.Windows;
using System.Windows.Controls;
using solmetix.Log;

namespace solmetix.Controls
{
    public partial class FileTransferProgressDialog : UserControl, ILogSource
    {
        public FileTransferProgressDialog()
        {
            InitializeComponent();
            Loaded += OnLoaded;
        }

        public string ModuleName => "FTProgress";

        private void OnLoaded(object sender, RoutedEventArgs args)
        {
        }
    }
}
