/*
 * Handles a chat-style text box: Enter sends the text through the view model, and Shift+Enter
 * inserts a carriage return. Input is capped at the view model's MAX_INPUT_LENGTH, and a
 * placeholder shows only while the box is empty. The caret position is kept in the view model
 * across hide and show, and hiding also triggers the "HideChatPopup" command after a short delay.
 */
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using solmetix.ViewModel;

namespace solmetix.Controls;
/// <summary>
/// MessageInputDialog.xaml 的互動邏輯
/// </summary>
public partial class MessageInputDialog : System.Windows.Controls.UserControl
{
    public MessageInputDialog()
    {
        InitializeComponent();
        Loaded += OnLoaded;

        IsVisibleChanged += OnIsVisibleChanged;
    }

    void OnIsVisibleChanged(object sender, DependencyPropertyChangedEventArgs args)
    {
        // Queued on the dispatcher so the focus and caret changes run after the visibility change
        // has been processed.
        Dispatcher.BeginInvoke(async () =>
        {
            InputTextBox.Focus();

            if (DataContext is MessageInputDialogViewModel vm)
            {
                if ((bool)args.NewValue)
                {
                    InputTextBox.CaretIndex = vm.CaretIndex;
                }
                else
                {
                    vm.CaretIndex = InputTextBox.CaretIndex;

                    // The caret is saved first; the popup-hiding command then runs after 200 ms.
                    await Task.Delay(200);

                    vm.CommandAction.Execute("HideChatPopup");
                }
            }
        });
    }

    void OnLoaded(object sender, RoutedEventArgs args)
    {
        Loaded -= OnLoaded;
    }

    void Button_Click(object sender, RoutedEventArgs args)
    {

    }

    private void InputTextBox_PreviewKeyDown(object sender, KeyEventArgs args)
    {
        if (args.Key == Key.Return)
        {
            if ((Keyboard.Modifiers & ModifierKeys.Shift) > 0)
            {
                int index = InputTextBox.CaretIndex;

                // Example: text "ab" with the caret at 1 becomes a, carriage return, b, with the
                // caret moved to 2.
                if (string.IsNullOrEmpty(InputTextBox.Text))
                {
                    InputTextBox.Text += '\r';
                }
                else
                {
                    InputTextBox.Text = InputTextBox.Text.Insert(index, "\r");
                }

                InputTextBox.CaretIndex = index + 1;
            }
            else
            {
                if (DataContext is MessageInputDialogViewModel vm)
                {
                    vm.InputText = InputTextBox.Text;
                    vm.SendMsg();
                }
            }

            // Marking Return handled stops the text box from processing the key itself.
            args.Handled = true;
        }
    }

    private void InputTextBox_PreviewKeyUp(object sender, KeyEventArgs args)
    {
        var key = args.Key;
    }

    private void InputTextBox_TextChanged(object sender, TextChangedEventArgs args)
    {
        if (DataContext is MessageInputDialogViewModel vm)
        {
            if (InputTextBox.Text.Length > 0)
            {
                // At or above the limit the text is cut to exactly MAX_INPUT_LENGTH characters.
                // For example, 105 pasted characters with a limit of 100 keep the first 100, and
                // the caret is put back at its prior index.
                if (InputTextBox.Text.Length >= vm.MAX_INPUT_LENGTH)
                {
                    int index = InputTextBox.CaretIndex;

                    InputTextBox.Text = InputTextBox.Text.Substring(0, vm.MAX_INPUT_LENGTH);
                    InputTextBox.CaretIndex = index;
                }

                InputTextPlaceHolder.Visibility = Visibility.Collapsed;
            }
            else
            {
                InputTextPlaceHolder.Visibility = Visibility.Visible;
            }
        }
    }
}
