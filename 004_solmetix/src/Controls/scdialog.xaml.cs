/*
 * Code-behind for the security code entry dialog. Loading focuses the inner password box; each
 * text change is copied into the SCViewModel's SecurityCode, and Return with non-empty text runs
 * the view model's "OK" command. Any visibility change empties the password box, so an earlier
 * code does not remain when the dialog returns.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using solmetix.Log;
using solmetix.ViewModel;

namespace solmetix.Controls
{
    public partial class SCDialog : UserControl, ILogSource
    {
        public string ModuleName
        {
             get { return "SCDialog"; }
        }
        
        public SCDialog()
        {
            InitializeComponent();
            this.Loaded += OnLoaded;
            SecurityCodeTextBox.KeyDown += OnTextBoxKeyDown;
            SecurityCodeTextBox.NativeTextBox.TextChanged += TextBox_TextChanged;
        }
        void OnLoaded(object sender, RoutedEventArgs args)
        {
            SecurityCodeTextBox.NativePasswordBox.Focus();
        }

        private void SCD_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            // Runs on both showing and hiding, so the box is blank whenever the dialog appears.
            SecurityCodeTextBox.NativePasswordBox.Password = "";
        }
        void OnTextBoxKeyDown(object sender, KeyEventArgs args)
        {
            // Return on an empty field does nothing, so "OK" is never run without a code.
            if (args.Key == System.Windows.Input.Key.Return && SecurityCodeTextBox.Text != "")
            {
                SCViewModel vm = this.DataContext as SCViewModel;
                if (vm != null)
                {
                    vm.CommandAction.Execute("OK");
                    // Marking the key handled stops Return from reaching other handlers after "OK"
                    // has run.
                    args.Handled = true;
                }
            }
        }
        /// <summary>
        /// Keeps SecurityCode matching the visible text on every edit, before any "OK" command
        /// reads it.
        /// </summary>
        private void TextBox_TextChanged(object sender, TextChangedEventArgs e)
        {
            ((SCViewModel)this.DataContext).SecurityCode = ((TextBox)sender).Text;
        }
    }
}
