/*
 * Loads its layout through InitializeComponent and identifies itself for ILogSource under the
 * fixed module name VModalMsgBox.
 */
using System.Windows;
using System.Windows.Controls;
using solmetix.Log;

namespace solmetix.Controls
{
    /// <summary>
    /// Interaction logic for VerticalModalMsgBox.xaml
    /// </summary>
    public partial class VerticalModalMsgBox : UserControl, ILogSource
    {
        public VerticalModalMsgBox()
        {
            InitializeComponent();
        }
        public string ModuleName => "VModalMsgBox";

        private void OnLoaded(object sender, RoutedEventArgs args)
        {
        }
    }
}
