/*
 * A row of single-character text boxes, one per position, that together hold a short code. On load
 * the boxes are built from Length and cleared. Typing a character in a box moves focus to the next
 * box, and Backspace in an empty box moves back. A paste is spread across the boxes from the
 * first. Each box change republishes the joined text through TextProperty, and InputComplete is
 * raised when the last box receives its character. When IsNumeric is true, text for which
 * StringOperation.IsMatchPattern matches [^0-9]+ is rejected or cleared.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Documents;
using System.Windows.Input;
using System.Windows.Media;
using solmetix.Utilities;

namespace solmetix.Controls
{
    /// <summary>
    /// Interaction logic for ByCharInputPanel.xaml.
    /// </summary>
    public partial class ByCharInputPanel : UserControl
    {
        /// <summary>
        /// A box counts as full, and focus advances, when its text reaches exactly this many
        /// characters.
        /// </summary>
        public const int MAX_DIGIT_IN_SINGLE_BOX = 1;
        /// <summary>
        /// Defaults to true, and the paste, text-change and text-input handlers all read it.
        /// </summary>
        public static readonly DependencyProperty IsNumericProperty =
            DependencyProperty.Register("IsNumeric", typeof(bool), typeof(ByCharInputPanel),
            new PropertyMetadata(true));

        /// <summary>
        /// Read only once, when the control first loads; the default of 0 builds no boxes.
        /// </summary>
        public static readonly DependencyProperty LengthProperty =
            DependencyProperty.Register("Length", typeof(int), typeof(ByCharInputPanel),
            new PropertyMetadata(0, OnLengthChanged));

        /// <summary>
        /// Holds the text box of each border on the panel, in panel order.
        /// </summary>
        private List<TextBox> _lstDigitControls = new List<TextBox>();

        /// <summary>
        /// Written through SetCurrentValue on every box change so that a binding on it sees the
        /// joined text; the CLR Text property below does not read it back.
        /// </summary>
        public static readonly DependencyProperty TextProperty =
            DependencyProperty.Register("Text", typeof(string), typeof(ByCharInputPanel),
            new PropertyMetadata(""));

        public ByCharInputPanel()
        {
            InitializeComponent();
            this.Loaded += OnLoaded;
            // The pasting handler is attached to the whole control, so a paste into any box goes
            // through OnPasting.
            DataObject.AddPastingHandler(this, OnPasting);
        }

        /// <summary>
        /// Raised from TextBox_TextChanged when a character lands in the last box and there is no
        /// next box to move to.
        /// </summary>
        public event RoutedEventHandler InputComplete;

        public bool IsNumeric
        {
            set { SetValue(IsNumericProperty, value); }
            get { return (bool)GetValue(IsNumericProperty); }
        }

        public int Length
        {
            set { SetValue(LengthProperty, value); }
            get { return (int)GetValue(LengthProperty); }
        }

        private static void OnLengthChanged(DependencyObject obj, DependencyPropertyChangedEventArgs args)
        {
        }

        public string Text
        {
            get
            {
                // Joins the boxes' text in panel order, and empty boxes add nothing: boxes '1', ''
                // and '3' give "13".
                string strText = string.Empty;
                foreach (TextBox tb in _lstDigitControls)
                {
                    strText += tb.Text;
                }

                return strText;
            }
        }

        private void OnLoaded(object sender, RoutedEventArgs args)
        {
            // Unsubscribing keeps the boxes from being rebuilt and cleared if Loaded fires again
            // when the control is reattached to the tree.
            this.Loaded -= OnLoaded;
            SetDigits(Length);
            ClearAll();
        }

        private void OnPasting(object sender, DataObjectPastingEventArgs args)
        {
            // Non-text data is left alone, so the default paste handling still runs for it.
            if (args.DataObject.GetDataPresent(DataFormats.UnicodeText))
            {
                string strPaste = args.DataObject.GetData(DataFormats.UnicodeText) as string;

                // Marking the paste handled and cancelling it keeps the whole string out of the
                // focused box. Instead FillWithText spreads it, or it is dropped when IsNumeric is
                // set and it fails the digit check.
                args.Handled = true;
                args.CancelCommand();

                if (!IsNumeric || !StringOperation.IsMatchPattern(strPaste, @"[^0-9]+"))
                {
                    FillWithText(strPaste);
                }
            }
        }

        /// <summary>
        /// Grows or shrinks the row to count boxes and keeps the existing boxes and their text; a
        /// count of 0 or less leaves the row as it is. The trim below assumes InputCollectionPanel
        /// holds only these borders, in the same order as the list.
        /// </summary>
        public void SetDigits(int count)
        {
            if (count <= 0)
            {
                return;
            }

            for (int i = 0; i < count; ++i)
            {
                if (i >= _lstDigitControls.Count)
                {
                    Border border = CreatSingleDigitControl(i == 0);

                    if (border.Child is TextBox c)
                    {
                        _lstDigitControls.Add(c);
                    }

                    InputCollectionPanel.Children.Add(border);
                }
            }

            if (count < _lstDigitControls.Count)
            {
                // Removes the surplus borders from the panel and their text boxes from the list.
                InputCollectionPanel.Children.RemoveRange(count, _lstDigitControls.Count - count);
                _lstDigitControls.RemoveRange(count, _lstDigitControls.Count - count);
            }
        }

        /// <summary>
        /// Generate input frame
        /// </summary>
        private Border CreatSingleDigitControl(bool isFirst = false)
        {
            // A 16-unit gap separates each box from the one before it; only the box at index 0 has
            // none.
            double marginLeft = isFirst ? 0 : 16;
            Border border = new Border
            {
                BorderThickness = new Thickness(1),
                CornerRadius = new CornerRadius(4),
                Margin = new Thickness(marginLeft, 0, 0, 0)
            };
            // Resource references are used instead of fixed brushes, so the border and background
            // follow later changes to those resource keys.
            border.SetResourceReference(Border.BorderBrushProperty,
                                        "TwoStepVerification.Input.Border.Brush");
            border.SetResourceReference(Border.BackgroundProperty,
                                        "TwoStepVerification.Input.Backbround.Brush");

            TextBox digitControl = new TextBox
            {
                Width = 38,
                Height = 40,
                BorderThickness = new Thickness(0),
                Margin = new Thickness(0, 6, 0, 0)
            };

            digitControl.SetResourceReference(TextBoxBase.CaretBrushProperty,
                                              "TextField.Foreground");

            // Every box shares the same three handlers, and each handler finds its box through the
            // sender.
            digitControl.TextChanged += TextBox_TextChanged;
            digitControl.PreviewKeyDown += TextBox_PreviewKeyDown;
            digitControl.PreviewTextInput += TextBox_PreviewTextInput;

            // Input method editors are turned off for the box, so characters arrive as ordinary
            // text input.
            InputMethod.SetIsInputMethodEnabled(digitControl, false);
            InputMethod.SetIsInputMethodSuspended(digitControl, true);

            // FindResource throws if the InputDigitStyle key cannot be found.
            digitControl.Style = (Style)FindResource("InputDigitStyle");

            border.Child = digitControl;

            return border;
        }

        public void ClearAll()
        {
            // Clearing each box raises its TextChanged, which republishes the empty joined text.
            foreach (TextBox tb in _lstDigitControls)
            {
                tb.Text = "";
            }

            if (_lstDigitControls.Count <= 0)
            {
                return;
            }

            // Focus on the first box is queued on the dispatcher and held back 300 ms, so it
            // happens after the caller has returned.
            Dispatcher.InvokeAsync(async () =>
                                           {
                                               await Task.Delay(300);
                                               _lstDigitControls[0].Focus();
                                           });
        }

        /// <summary>
        /// Set focus to next input box
        /// </summary>
        private bool JumpToNextDigitBox(TextBox tb, bool goForward = true)
        {
            // Returns true only when there is nowhere to move, that is forward from the last box
            // or backward from the first. A box that is not in the list returns false and moves
            // nothing.
            bool bInputCompleted = false;
            int indexOfTb = _lstDigitControls.IndexOf(tb);
            if (indexOfTb < 0)
            {
                return bInputCompleted;
            }

            if (goForward && indexOfTb + 1 < _lstDigitControls.Count)
            {
                _lstDigitControls[indexOfTb + 1].Focus();
                // Selecting the next box's content lets the next keystroke replace any character
                // already there.
                _lstDigitControls[indexOfTb + 1].SelectAll();
            }
            else if (!goForward && indexOfTb - 1 >= 0)
            {
                _lstDigitControls[indexOfTb - 1].Focus();
            }
            else
            {
                bInputCompleted = true;
            }

            return bInputCompleted;
        }

        /// <summary>
        /// Writes one character of text into each box, starting at the first, and returns how many
        /// were written. With four boxes and "12", boxes 0 and 1 get '1' and '2', box 2 takes
        /// focus, and boxes 2 and 3 keep their old text; the return is 2. Text longer than the row
        /// is cut off at the last box.
        /// </summary>
        private int FillWithText(string text)
        {
            int nEffectCharCount = 0;
            if (IsNumeric && StringOperation.IsMatchPattern(text, @"[^0-9]+"))
            {
                return nEffectCharCount;
            }

            foreach (TextBox tb in _lstDigitControls)
            {
                if (nEffectCharCount < text.Length)
                {
                    // Each write raises TextChanged for that box, which advances focus and, on the
                    // last box, raises InputComplete.
                    tb.Text = "" + text[nEffectCharCount];
                    nEffectCharCount += 1;
                }
                else
                {
                    // Focus goes to the first unfilled box, but only if something was written.
                    if (nEffectCharCount > 0)
                    {
                        tb.Focus();
                    }

                    break;
                }
            }
            return nEffectCharCount;
        }

        private void TextBox_PreviewKeyDown(object sender, KeyEventArgs args)
        {
            if (sender is not TextBox tb)
            {
                return;
            }

            // Backspace moves back only when the box is already empty; a box that holds a
            // character loses it first in the normal way.
            if (args.Key == Key.Back && tb.CaretIndex == 0 && tb.Text.Length == 0)
            {
                JumpToNextDigitBox(tb, false);
            }
        }

        private void TextBox_TextChanged(object sender, TextChangedEventArgs args)
        {
            // Runs before the sender check, so every change is published, clearing included.
            SetCurrentValue(TextProperty, Text);

            if (sender is not TextBox tb)
            {
                return;
            }

            if (string.IsNullOrEmpty(tb.Text))
            {
                return;
            }

            if (IsNumeric && StringOperation.IsMatchPattern(tb.Text, @"[^0-9]+"))
            {
                // Clearing here raises TextChanged again, and that second call stops at the empty
                // check above.
                tb.Text = string.Empty;
                return;
            }

            // Together the two conditions mean exactly one character.
            if (tb.Text.Length <= MAX_DIGIT_IN_SINGLE_BOX &&
                tb.Text.Length == MAX_DIGIT_IN_SINGLE_BOX)
            {
                args.Handled = true;

                if (JumpToNextDigitBox(tb))
                {
                    InputComplete?.Invoke(this, new RoutedEventArgs());
                }
            }
        }

        private void TextBox_PreviewTextInput(object sender, TextCompositionEventArgs args)
        {
            if (sender is not TextBox tb)
            {
                return;
            }

            // Text input of more than one character at once is blocked outright.
            if (args.Text.Length > MAX_DIGIT_IN_SINGLE_BOX)
            {
                args.Handled = true;

                return;
            }

            if (!IsNumeric)
            {
                return;
            }

            // This checks the box's current text; an incoming non-digit is cleared afterwards by
            // TextBox_TextChanged.
            if (StringOperation.IsMatchPattern(tb.Text, @"[^0-9]+"))
            {
                args.Handled = true;
            }
        }
    }
}
