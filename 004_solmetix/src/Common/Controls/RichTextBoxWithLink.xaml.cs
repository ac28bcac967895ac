/*
 * Hosts a RichTextBox (TextBoxMain) whose content is rebuilt from plain text into a single
 * paragraph, where http, https and ftp addresses become clickable hyperlinks. The rebuild runs
 * when the Text property changes and when certain keys are pressed; in the key case it reads the
 * box's current text. Each pass records the caret as a character offset, replaces the document,
 * then puts the caret back at that offset. Pastes are reduced to plain Unicode text, and a
 * placeholder string is cleared or filled depending on whether the box holds visible text.
 */
using System;
using System.Diagnostics;
using System.Text.RegularExpressions;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Input;
using System.Windows.Navigation;
using solmetix.Properties;

namespace common.Controls
{
    public partial class RichTextBoxWithLink : UserControl
    {
        public RichTextBoxWithLink()
        {
            InitializeComponent();
            Loaded += OnLoaded;
            // This handler is registered on the whole control, so every paste goes through
            // OnPasting before the RichTextBox applies it.
            DataObject.AddPastingHandler(this, OnPasting);
        }
        public event RoutedEventHandler? TextEdited;
        public const int MAX_DIGIT_IN_SINGLE_BOX = 1;
        public TextChangedEventHandler OnTextEdited { get; set; }

        /// <summary>
        /// The default is the empty string; WPF calls OnTextChanged only when the stored value
        /// actually changes, so assigning the same string again does not rebuild the document.
        /// </summary>
        public static readonly DependencyProperty TextProperty =
            DependencyProperty.Register("Text", typeof(string), typeof(RichTextBoxWithLink), new PropertyMetadata(string.Empty, OnTextChanged));

        public string Text
        {
            get { return (string)GetValue(TextProperty); }
            set { SetValue(TextProperty, value); }
        }

        private static void OnTextChanged(DependencyObject obj, DependencyPropertyChangedEventArgs args)
        {
            if (obj is RichTextBoxWithLink control)
            {
                control.UpdateDocument(args.NewValue as string);
            }
        }

        /// <summary>
        /// The default is true; when it is false, matched addresses are still split out but are
        /// added as plain runs.
        /// </summary>
        public static readonly DependencyProperty EnableAutoHyperlinkProperty =
            DependencyProperty.Register("EnableAutoHyperlink", typeof(bool),
                                        typeof(RichTextBoxWithLink), new PropertyMetadata(true));

        public bool EnableAutoHyperlink
        {
            get { return (bool)GetValue(EnableAutoHyperlinkProperty); }
            set { SetValue(EnableAutoHyperlinkProperty, value); }
        }
        public static readonly DependencyProperty PlaceHolder4BodyProperty =
            DependencyProperty.Register("PlaceHolder4Body", typeof(string), typeof(RichTextBoxWithLink), new PropertyMetadata(string.Empty));

        public string PlaceHolder4Body
        {
            get { return (string)GetValue(PlaceHolder4BodyProperty); }
            set { SetValue(PlaceHolder4BodyProperty, value); }
        }
        public static readonly DependencyProperty IsReadOnlyProperty =
            DependencyProperty.Register("IsReadOnly", typeof(bool), typeof(RichTextBoxWithLink), new PropertyMetadata(default(bool)));

        public bool IsReadOnly
        {
            get { return (bool)GetValue(IsReadOnlyProperty); }
            set { SetValue(IsReadOnlyProperty, value); }
        }

        /// <summary>
        /// UpdateDocument sets this to true after every rebuild; nothing in this class sets it back
        /// to false.
        /// </summary>
        public static readonly DependencyProperty TextChangedProperty =
            DependencyProperty.Register("TextChanged", typeof(bool), typeof(RichTextBoxWithLink), new PropertyMetadata(default(bool)));

        public bool TextChanged
        {
            get { return (bool)GetValue(TextChangedProperty); }
            set { SetValue(TextChangedProperty, value); }
        }

        /// <summary>
        /// The handler unsubscribes itself on first load, so it runs at most once.
        /// </summary>
        private void OnLoaded(object sender, RoutedEventArgs args)
        {
            Loaded -= OnLoaded;
        }

        /// <summary>
        /// Cancelling the command and inserting the string at the caret drops any formatting from
        /// the source; data with no Unicode text form is cancelled and nothing is inserted.
        /// </summary>
        private void OnPasting(object sender, DataObjectPastingEventArgs args)
        {
            if (args.DataObject.GetDataPresent(DataFormats.UnicodeText))
            {
                string text = args.DataObject.GetData(DataFormats.UnicodeText) as string;
                args.CancelCommand();
                TextBoxMain.CaretPosition.InsertTextInRun(text);
            }
            else
            {
                args.CancelCommand();
            }
        }
        public void UpdateDocument(string? text)
        {
            text ??= string.Empty;
            Paragraph paragraph = new();
            // The one-second timeout bounds how long matching can take on long input.
            Regex regex = new(@"\b(https?|ftp)://[^\s]+", RegexOptions.None, TimeSpan.FromSeconds(1));

            // The caret is saved as a character count because the document's blocks are about to
            // be replaced.
            TextPointer currentCaretPos = TextBoxMain.CaretPosition;
            int caretOffset = GetTextOffset(TextBoxMain.Document.ContentStart, currentCaretPos);

            int lastMatchEnd = 0;
            foreach (Match match in regex.Matches(text))
            {
                if (match.Index > lastMatchEnd)
                {
                    paragraph.Inlines.Add(new Run(text.Substring(lastMatchEnd, match.Index - lastMatchEnd)));
                }

                // Uri.TryCreate catches a match that the regex accepts but Uri cannot parse; that
                // text stays a plain run.
                if (EnableAutoHyperlink && Uri.TryCreate(match.Value, UriKind.Absolute, out Uri? uri))
                {
                    var hyperlink = new Hyperlink(new Run(match.Value))
                    {
                        NavigateUri = uri
                    };
                    hyperlink.RequestNavigate += Hyperlink_RequestNavigate;
                    paragraph.Inlines.Add(hyperlink);
                }
                else
                {
                    paragraph.Inlines.Add(new Run(match.Value));
                }

                lastMatchEnd = match.Index + match.Length;
            }

            if (lastMatchEnd < text.Length)
            {
                paragraph.Inlines.Add(new Run(text.Substring(lastMatchEnd)));
            }

            // Clearing removes every block, so after each pass the whole content is one paragraph.
            TextBoxMain.Document.Blocks.Clear();
            TextBoxMain.Document.Blocks.Add(paragraph);

            // An offset past the new text resolves to the document start rather than to null.
            var newCaretPos = GetTextPositionAtOffset(TextBoxMain.Document.ContentStart, caretOffset);
            if (newCaretPos != null)
            {
                TextBoxMain.CaretPosition = newCaretPos;
            }
            TextChanged = true;
        }

        /// <summary>
        /// Rebuilds from what the user has typed. A TextRange over the whole document ends with
        /// "\r\n" for the paragraph end, and trimming it keeps that break out of the rebuilt Run.
        /// </summary>
        private void UpdateDocument(RichTextBox rtb)
        {
            if (rtb == null)
            {
                return;
            }

            string text = new TextRange(rtb.Document.ContentStart, rtb.Document.ContentEnd).Text;
            if (text.EndsWith("\r\n"))
            {
                text = text.Substring(0, text.Length - 2);
            }
            UpdateDocument(text);
        }

        /// <summary>
        /// The offset is the length of the plain text between the two pointers, the same measure
        /// that GetTextPositionAtOffset counts back.
        /// </summary>
        private int GetTextOffset(TextPointer start, TextPointer position)
        {
            return new TextRange(start, position).Text.Length;
        }

        private TextPointer GetTextPositionAtOffset(TextPointer start, int offset)
        {
            int currentOffset = 0;
            for (TextPointer pointer = start; pointer != null; pointer = pointer.GetNextContextPosition(LogicalDirection.Forward))
            {
                if (pointer.GetPointerContext(LogicalDirection.Forward) == TextPointerContext.Text)
                {
                    string run = pointer.GetTextInRun(LogicalDirection.Forward);
                    if (currentOffset + run.Length >= offset)
                    {
                        return pointer.GetPositionAtOffset(offset - currentOffset);
                    }
                    currentOffset += run.Length;
                }
            }
            return start;
        }

        private void Hyperlink_RequestNavigate(object sender, RequestNavigateEventArgs args)
        {
            // UseShellExecute hands the address to the system's default handler for its scheme.
            Process.Start(new ProcessStartInfo(args.Uri.AbsoluteUri) { UseShellExecute = true });
        }

        /// <summary>
        /// These keys can change or complete a URL, so the document is rebuilt from the box's
        /// current text and links are detected again.
        /// </summary>
        private void TextBoxMain_KeyDown(object sender, KeyEventArgs args)
        {
            if (sender is not RichTextBox richTextBox)
            {
                return;
            }

            switch (args.Key)
            {
                case Key.Back:
                case Key.Delete:
                case Key.Decimal:
                case Key.OemPeriod:
                case Key.Oem1:
                    UpdateDocument(richTextBox);
                    break;
            }
        }
        private void TextBoxMain_PreviewKeyDown(object? sender, KeyEventArgs args)
        {
            if (sender is not RichTextBox richTextBox)
            {
                return;
            }

            switch (args.Key)
            {
                // Enter is marked handled and replaced with a line break, which keeps the content
                // inside the single paragraph that UpdateDocument builds.
                case Key.Enter:
                    args.Handled = true;
                    EditingCommands.EnterLineBreak.Execute(null, richTextBox);
                    break;
                // Space is caught in the preview phase, so the rebuild runs before the space
                // itself is inserted.
                case Key.Space:
                    UpdateDocument(richTextBox);
                    break;
            }
        }

        private void TextBoxMain_TextChanged(object? sender, TextChangedEventArgs args)
        {
            if (sender is RichTextBox richTextBox)
            {
                string textContent = new TextRange(richTextBox.Document.ContentStart,
                                                   richTextBox.Document.ContentEnd).Text;
                // Content made only of whitespace counts as empty, so the placeholder from the
                // resources shows again.
                PlaceHolder4Body = textContent.TrimEnd().Length > 0
                                   ? string.Empty
                                   : solmetix.Properties.Resources.IDS_INVITE_USER_BODY_PLACEHOLDER;
                TextEdited?.Invoke(this, new RoutedEventArgs());
            }
        }

        public string GetPlainText()
        {
            return new TextRange(TextBoxMain.Document.ContentStart, TextBoxMain.Document.ContentEnd).Text;
        }

        /// <summary>
        /// Passes focus from the UserControl on to the inner RichTextBox.
        /// </summary>
        private void OnGotFocus(object sender, RoutedEventArgs args)
        {
            TextBoxMain.Focus();
        }

        /// <summary>
        /// A negative offset moves the caret to the document end. Any other offset goes through
        /// GetTextPositionAtOffset, so an offset past the text puts the caret at the document
        /// start.
        /// </summary>
        public void MoveCaret(int offset)
        {
            if (offset < 0)
            {
                TextBoxMain.CaretPosition = TextBoxMain.Document.ContentEnd;
                return;
            }
            TextPointer? pos = GetTextPositionAtOffset(TextBoxMain.Document.ContentStart, offset);
            TextBoxMain.CaretPosition = pos;
        }
    }
}
