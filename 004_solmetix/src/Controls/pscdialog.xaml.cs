/*
 * Code-behind for the personal code entry dialog. On load it focuses the inner password box; each
 * text change is copied into the PSCViewModel's PersonalCode, and Return with non-empty text runs
 * the view model's "OK" command. When visibility changes, the password box is emptied so the code
 * is not kept between showings.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using solmetix.Log;
using solmetix.ViewModel;

namespace solmetix.Controls
{
    public partial class PSCDialog : UserControl, ILogSource
    {
        public string ModuleName
        {
             get { return "SCDialog"; }
        }
        
        public PSCDialog()
        {
            InitializeComponent();
            this.Loaded += OnLoaded;
            PersonalCodeTextBox.KeyDown += OnTextBoxKeyDown;
            PersonalCodeTextBox.NativeTextBox.TextChanged += TextBox_TextChanged;
        }
        void OnLoaded(object sender, RoutedEventArgs args)
        {
            PersonalCodeTextBox.NativePasswordBox.Focus();
        }

        private void PSCD_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            // Runs on both showing and hiding, so the box is blank whenever the dialog appears.
            PersonalCodeTextBox.NativePasswordBox.Password = "";
        }
        void OnTextBoxKeyDown(object sender, KeyEventArgs args)
        {
            // Return on an empty field does nothing, so "OK" is never run without a code.
            if (args.Key == System.Windows.Input.Key.Return && PersonalCodeTextBox.Text != "")
            {
                PSCViewModel vm = this.DataContext as PSCViewModel;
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
        /// Keeps PersonalCode matching the visible text on every edit, before any "OK" command
        /// reads it.
        /// </summary>
        private void TextBox_TextChanged(object sender, TextChangedEventArgs e)
        {
            ((PSCViewModel)this.DataContext).PersonalCode = ((TextBox)sender).Text;
        }
    }
}
