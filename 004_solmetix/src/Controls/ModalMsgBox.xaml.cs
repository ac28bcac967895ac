/*
 * Lays out a modal message box from its ModalMsgBoxViewModel once the control is loaded. It
 * splices clickable links into the message and the inner message, focuses the input box, enables
 * the primary button only for non-blank input and shows a character counter. A separate background
 * loop cycles sixteen vector frames through an inner loading image. That image's visibility starts
 * and stops the loop through a shared stop flag.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Media;
using System.Windows.Navigation;
using common;
using common.Utilities;
using solmetix.Log;
using solmetix.ViewModel;

namespace solmetix.Controls {
    public partial class ModalMsgBox : UserControl, ILogSource
    {
        private Task _loadingTask;
        private bool _stopLoading;
        private List<DrawingImage> _loadingImages = new List<DrawingImage>();

        public ModalMsgBox() {
            this.InitializeComponent();
            Loaded += OnLoaded;            
            ImageInnerLoading.IsVisibleChanged += ImageInnerLoading_IsVisibleChanged;
            // Preloads the frames keyed loading01 to loading16. FindResource throws if any key is
            // missing, and the list order is the playback order.
            for (int i = 1; i <= 16; i++)
            {
                var drawingImage = Application.Current.FindResource($"loading{i:00}") as DrawingImage;
                _loadingImages.Add(drawingImage);
            }
        }

        private void OnLoaded(object sender, RoutedEventArgs args) {
            // Unhooks itself, so this view-model-driven layout runs only on the first Loaded and
            // not again if the control is reattached.
            this.Loaded -= OnLoaded;
            var data = this.DataContext as ModalMsgBoxViewModel;
            if(data != null) {
                if(string.IsNullOrEmpty(data.MessageBoxDescript)) {
                    MessageBoxMsg.Visibility = Visibility.Collapsed;
                }

                if (!string.IsNullOrEmpty(data.MessageBoxLink) && !string.IsNullOrEmpty(data.MessageBoxLinkDisplayName)) {
                    var hyperlink = new Hyperlink(new Run(data.MessageBoxLinkDisplayName))
                    {
                        NavigateUri = new Uri(data.MessageBoxLink)
                    };
                    hyperlink.RequestNavigate += Link_RequestNavigate;
                    hyperlink.Foreground = Application.Current.FindResource("Dialog.Link") as SolidColorBrush;

                    // The description holds a {0} placeholder where the link goes. For example,
                    // "See {0} for details" becomes "See ", the link, then " for details". Without
                    // a placeholder, the link is appended after the whole text.
                    var arry = data.MessageBoxDescript.Split("{0}");
                    MessageBoxMsg.Inlines.Clear();
                    MessageBoxMsg.Inlines.Add(new Run(arry[0]));
                    MessageBoxMsg.Inlines.Add(hyperlink);
                    if (arry.Length > 1)
                        MessageBoxMsg.Inlines.Add(new Run(arry[1]));
                }

                if(!string.IsNullOrEmpty(data.InnerLink)&& !string.IsNullOrEmpty(data.InnerLinkDisplayName)) {
                    var hyperlink = new Hyperlink(new Run(data.InnerLinkDisplayName))
                    {
                        NavigateUri = new Uri(data.InnerLink)
                    };
                    hyperlink.RequestNavigate += Link_RequestNavigate;

                    var arry = data.InnerMessage.Split("{0}");
                    MessageBoxInnerMsg.Inlines.Clear();
                    // Uses the same placeholder scheme as the main message, with a space inserted
                    // before the link.
                    MessageBoxInnerMsg.Inlines.Add(new Run(arry[0]+" "));
                    MessageBoxInnerMsg.Inlines.Add(hyperlink);
                    if (arry.Length > 1)
                        MessageBoxInnerMsg.Inlines.Add(new Run(arry[1]));
                }

                if(InputTextBox.Visibility == Visibility.Visible) {
                    InputTextBox.Focus();
                    InputTextBox.SelectAll();
                }

                // Starts the primary button disabled when blank input is not allowed, using the
                // same trim as the TextChanged handler.
                if (!data.AllowSubmitEmpty && InputTextBox.Text.Trim().Length <= 0) {
                    PrimaryButton.IsEnabled = false;
                }

                // The counter handler is hooked only for a positive limit. Removing it otherwise
                // is harmless when it was never added.
                if (data.InputTextLimitation > 0) {
                    InputTextBox.TextChanged += InputTextBox_TextChanged;
                }
                else {
                    InputTextBox.TextChanged -= InputTextBox_TextChanged;
                }

                if(data.InputHint.Length > 0)
                {
                    TextBoxInputHint.Visibility = Visibility.Visible;
                }                
                
                if (data.IsAlert) {
                    // Uses a resource reference rather than a fixed brush, so the warning color
                    // follows later changes to that resource.
                    this.MessageBoxMsg.SetResourceReference(ForegroundProperty, "Dialog.Warning.Foreground");
                }
            }
        }

        private void InputTextBox_TextChanged(object sender, TextChangedEventArgs args) {
            var vm = this.DataContext as ModalMsgBoxViewModel;
            if (vm != null) {
                var textBox = sender as TextBox;
                if (textBox != null) {
                    // Shows the length against the limit, for example "12/50".
                    TextBoxInputCounting.Text = $"{textBox.Text.Length}/{vm.InputTextLimitation}";
                    if (!vm.AllowSubmitEmpty) {
                        // This trims all whitespace, matching the initial check.
                        if (string.IsNullOrEmpty(textBox.Text.Trim())) {
                            PrimaryButton.IsEnabled = false;
                        }
                        else {
                            PrimaryButton.IsEnabled = true;
                        }
                    }
                }                
            }
        }

        private void Link_RequestNavigate(object sender, RequestNavigateEventArgs args) {
            // UseShellExecute hands the URI to the operating system's default handler, such as a
            // browser, instead of trying to run it as an executable.
            System.Diagnostics.Process.Start(new System.Diagnostics.ProcessStartInfo(args.Uri.ToString()) { UseShellExecute = true });
        }

        private void ImageInnerLoading_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e) {
            var isVisible = (bool)e.NewValue;
            if (isVisible) {
                StartAnimation();
            }
            else {
                StopAnimation();
            }
        }

        private void StopAnimation() {
           // Only raises the flag. The loop sees it after its current 100 ms delay and then ends.
           _stopLoading = true;
        }

        private void StartAnimation() {
            // Clearing the flag first lets a loop that is still running keep going, so showing the
            // image again quickly reuses that loop instead of starting a second one.
            _stopLoading = false;
            if (_loadingTask?.IsCompleted ?? true) {
                _loadingTask = Task.Run(async () => {
                    int idx = 0;
                    do {
                        // The loop runs on a thread-pool thread, so each frame change is
                        // marshalled to the UI thread.
                        Dispatcher.Invoke(() => {
                            ImageInnerLoading.Source = _loadingImages[idx];
                        });
                        idx++;
                        if (idx >= _loadingImages.Count)
                            idx = 0;
                        // Shows one frame every 100 ms, so the sixteen frames repeat every 1.6
                        // seconds.
                        await Task.Delay(100);
                    } while (!_stopLoading);
                    // Clearing the task lets the next StartAnimation start a fresh loop.
                    _loadingTask = null;
                    return;
                });
            }
        }


        public string ModuleName => "ModalMsgBox";
    }
}
