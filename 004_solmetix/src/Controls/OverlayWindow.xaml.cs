/*
 * Code-behind for the WPF window that OverlayControl creates to carry its moved content.
 */
using System.Windows;
using System.Windows.Controls;

namespace solmetix.Controls
{
    /// <summary>
    /// OverlayWindow.xaml の相互作用ロジック
    /// </summary>
    public partial class OverlayWindow : Window
    {
        public OverlayWindow()
        {
            InitializeComponent();
        }
    }
}
