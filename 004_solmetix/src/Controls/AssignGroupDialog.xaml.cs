/*
 * Dialog for assigning a group: it forwards button clicks through a public Click event, narrows
 * the default-group button when the border becomes too small for it beside OK and Cancel, and
 * hooks into its view model's refresh callbacks. On load it measures the space the fixed buttons
 * occupy and then starts listening for border size changes. While the view model refreshes, the
 * group list's items source is detached, and it is reattached afterwards.
 */
namespace solmetix.Controls;

using System.Windows;
using System.Windows.Input;
using solmetix.Log;
using solmetix.ViewModel;

/// <summary>
/// Interaction logic for AssignGroupDialog.xaml
/// </summary>
public partial class AssignGroupDialog : ILogSource
{
    public event RoutedEventHandler? Click;

    private AssignGroupDialogViewModel? _dataContext;

    public AssignGroupDialog()
    {
        InitializeComponent();
        Loaded += this.OnLoaded;
    }

    private void OnSizeChanged(object sender, SizeChangedEventArgs args)
    {
        // Example: a 400-wide border with 250 occupied leaves 150; a wider button is clamped to
        // 150, otherwise NaN restores automatic width.
        double leftWidth = args.NewSize.Width - _occupiedButtonWidth;
        if (leftWidth < this.DefaultGroupButton.ActualWidth)
        {
            this.DefaultGroupButton.Width = System.Math.Max(0, leftWidth);
        }
        else
        {
            this.DefaultGroupButton.Width = double.NaN;
        }
    }


    double _occupiedButtonWidth;

    public string ModuleName => nameof(AssignGroupDialog);

    private void OnLoaded(object sender, System.Windows.RoutedEventArgs args)
    {
        this.Loaded -= OnLoaded;

        // Measured once after load, when ActualWidth values are known, and not re-measured on
        // later resizes.
        _occupiedButtonWidth = DefaultGroupButton.Margin.Left +
                               DefaultGroupButton.Margin.Right +
                               OKButton.ActualWidth +
                               OKButton.Margin.Left +
                               OKButton.Margin.Right +
                               CancelButton.ActualWidth +
                               CancelButton.Margin.Left +
                               CancelButton.Margin.Right;

        BorderAssignGroup.SizeChanged += OnSizeChanged;

        object dataContext = DataContext;
        if (dataContext is AssignGroupDialogViewModel assignGroupDialogViewModel)
        {
            _dataContext = assignGroupDialogViewModel;
            // Callbacks that are already set are kept; only unset ones are filled in.
            if (_dataContext.OnRefreshStart == null)
            {
                _dataContext.OnRefreshStart = DetachItemsSource;
            }

            if (_dataContext.OnRefreshEnd == null)
            {
                _dataContext.OnRefreshEnd = AttachItemsSource;
            }
        }
    }

    private void Button_Click(object sender, System.Windows.RoutedEventArgs args)
    {
        if (Click != null)
        {
            Click(this, args);
        }
    }

    private void TextBoxSearch_KeyDown(object sender, KeyEventArgs args)
    {
    }

    /// <summary>
    /// Unbinds the list for the duration of a refresh; AttachItemsSource binds it back to
    /// ItemsView.
    /// </summary>
    private void DetachItemsSource()
    {
        lbGroup.ItemsSource = null;
    }

    private void AttachItemsSource()
    {
        lbGroup.ItemsSource = _dataContext?.ItemsView;
    }
}
