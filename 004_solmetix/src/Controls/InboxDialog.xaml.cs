/*
 * Code-behind for the inbox popup. On its first load it takes an InboxViewModel from DataContext,
 * sizes the main grid from the popup size, and shows either the message list or the empty-inbox
 * panel. The close button hides the control and completes the view model's pending task with
 * "close".
 */
using System.Windows;
using System.Windows.Controls;
using solmetix.ViewModel;

namespace solmetix.Controls;

/// <summary>
/// InboxDialog.xaml 的互動邏輯
/// </summary>
public partial class InboxDialog : UserControl
{
    InboxViewModel? _dataContext;

    public InboxDialog()
    {
        InitializeComponent();
        this.Loaded += OnLoaded;
        this.IsKeyboardFocusWithinChanged += OnIsKeyboardFocusWithinChanged;
    }

    private void OnIsKeyboardFocusWithinChanged(object sender, DependencyPropertyChangedEventArgs args)
    {
    }

    private void OnLoaded(object sender, RoutedEventArgs args)
    {
        this.Loaded -= OnLoaded;

        if (this.DataContext is InboxViewModel dc)
        {
            _dataContext = dc;

            // Adds 32 to each side, e.g. a 400 by 300 popup gives a 432 by 332 grid.
            MainGrid.Width = _dataContext.PopupWidth + 32;
            MainGrid.Height = _dataContext.PopupHeight + 32;

            InboxListView.Visibility = (_dataContext.Messages.Count > 0) ? Visibility.Visible : Visibility.Collapsed;
            InboxNoMessageBorder.Visibility = (_dataContext.Messages.Count > 0) ? Visibility.Collapsed : Visibility.Visible;
        }
    }

    private void ListView_ScrollChanged(object sender, ScrollChangedEventArgs args)
    {
    }

    private void ButtonClose_Click(object sender, RoutedEventArgs args)
    {
        if (_dataContext is not null)
        {
            _dataContext.IsShowControl = false;
            // TrySetResult returns false instead of throwing if the task already completed, so a
            // repeated close click does nothing more.
            _dataContext.ShowingTaskCompletionSource.TrySetResult("close");
        }
    }
}
