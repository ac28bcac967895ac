/*
 * Copies the link text to the clipboard when the copy control is clicked or pressed, then shows a
 * "copied" state for three seconds before restoring the normal look. Both input handlers go
 * through one routine that a flag guards, so repeated clicks during the confirmation window are
 * ignored.
 */
namespace solmetix.Controls;

using System;
using System.Windows.Input;
using solmetix.Log;

/// <summary>
/// Interaction logic for AddComputerDialog.xaml
/// </summary>
public partial class AddComputerDialog : ILogSource
{
    /// <summary>
    /// Milliseconds the copied state stays visible: 3 * 1000 = 3000, passed straight to Task.Delay.
    /// </summary>
    public const int TIMESPAN_LINK_COPIED_DISPLAY = 3 * 1000;
    /// <summary>
    /// Set when a copy starts and cleared only after the confirmation period ends, which blocks
    /// re-entry.
    /// </summary>
    private bool _isClick;

    public AddComputerDialog()
    {
        this.InitializeComponent();
        Loaded += this.OnLoaded;
    }

    public string ModuleName => nameof(AddComputerDialog);

    private void OnLoaded(object sender, System.Windows.RoutedEventArgs args)
    {
        // Unsubscribed on the first load so the handler runs once even if the dialog is loaded
        // again.
        Loaded -= this.OnLoaded;

        _ = DataContext as ViewModel.AddComputerDialogViewModel;
    }


    private void ButtonCopyLink_Click(object sender, System.Windows.RoutedEventArgs args)
    {
        this.doCopy();
    }

    private void CopyButtonDown(object sender, System.Windows.Input.MouseButtonEventArgs args)
    {
        this.doCopy();
    }

    private void doCopy()
    {
        // A second click within the 3000 ms window returns here without copying again.
        if (_isClick) return;
        _isClick = true;
        this.Dispatcher.BeginInvoke(new Func<System.Threading.Tasks.Task>(async () =>
        {
            await common.ClipboardHelper.ClipboardUtil.TrySetClipboardTextAsync(LinkText.Text, 10, 50);
            CopyBorder.Cursor = null;
            CopyBorder.Background = (System.Windows.Media.SolidColorBrush)System.Windows.Application.Current.Resources["TextField.Background.Copy"];
            CopyReadyText.Visibility = System.Windows.Visibility.Visible;
            CopyBtn.Visibility = System.Windows.Visibility.Hidden;
            CopyReady.Visibility = System.Windows.Visibility.Visible;

            await System.Threading.Tasks.Task.Delay(TIMESPAN_LINK_COPIED_DISPLAY);

            // Restores the hand cursor and default background, then clears the flag last so that a
            // new copy can start.
            CopyBorder.Cursor = System.Windows.Input.Cursors.Hand;
            CopyBorder.Background = (System.Windows.Media.SolidColorBrush)System.Windows.Application.Current.Resources["TextField.Background"];
            CopyBtn.Visibility = System.Windows.Visibility.Visible;
            CopyReady.Visibility = System.Windows.Visibility.Hidden;
            CopyReadyText.Visibility = System.Windows.Visibility.Collapsed;
            _isClick = false;
        }));
    }
}
