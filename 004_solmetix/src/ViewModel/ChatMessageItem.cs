/*
 * Describes one chat message for display and derives its layout and styling from two flags:
 * FromSelf, which is true by default, and IsSystem. Own messages are right-aligned with 120 pixels
 * of space on the left, and other users' messages are left-aligned with that space on the right.
 * System messages get no padding, square corners and a transparent background. Font and menu
 * styles are looked up in application resources on every read.
 */
using CommunityToolkit.Mvvm.Input;
using CommunityToolkit.Mvvm.ComponentModel;
using System;
using System.Windows;
using System.Windows.Documents;
using System.Windows.Media;

namespace solmetix.ViewModel
{
    public class ChatMessageItem : ObservableObject
    {
        public ChatMessageItem()
        {
        }

        public int MessageLeftSpace => FromSelf? 120 : 0;

        public int MessageRightSpace => FromSelf ? 0 : 120;

        public HorizontalAlignment ViewHorizontalAlignment => FromSelf? HorizontalAlignment.Right : HorizontalAlignment.Left;

        public bool IsSystem { get; set; }

        public bool IsError { get; set; }

        public string Name { get; set; }

        /// <summary>
        /// The sender name appears only on another user's message that is not a system message.
        /// </summary>
        public Visibility NameVisibility => !IsSystem && !FromSelf ? Visibility.Visible : Visibility.Collapsed;

        /// <summary>
        /// FindResource throws if the key is not found, and the cast throws if the resource has a
        /// different type.
        /// </summary>
        public double NameFontSize => (double)(Application.Current.FindResource(@"Text.Strong.02.FontSize"));

        public FontFamily NameFontFamily => (FontFamily)(Application.Current.FindResource(@"Text.Hyperlink.02.FontFamily"));

        public FontWeight NameFontWeight => (FontWeight)(Application.Current.FindResource(@"Text.Hyperlink.02.FontWeight"));

        public string Message { get; set; }

        public Thickness MessagePadding => IsSystem ? new Thickness(0, 0, 0, 0) : new Thickness(8, 6, 8, 6);

        public double MessageFontSize => (double)(Application.Current.FindResource(@"Text.Body.02.FontSize"));

        public FontFamily MessageFontFamily => (FontFamily)(Application.Current.FindResource(@"Text.Body.02.FontFamily"));

        public FontWeight MessageFontWeight => (FontWeight)(Application.Current.FindResource(@"Text.Body.02.FontWeight"));

        /// <summary>
        /// A new brush is built on every read: transparent for system messages, one light colour
        /// for other users' messages and another for own messages.
        /// </summary>
        public Brush MessageBorderBackground => IsSystem ? new SolidColorBrush(Colors.Transparent) 
            : !FromSelf ? new SolidColorBrush(Color.FromRgb(223, 228, 233))
            : new SolidColorBrush(Color.FromRgb(215, 229, 250));

        public CornerRadius MessageRadius => IsSystem ? new CornerRadius(0, 0, 0, 0) : new CornerRadius(4, 4, 4, 4);

        /// <summary>
        /// System errors use the Chat.System.Err colour. Otherwise the background decides: a
        /// transparent background, as on other system messages, gets the theme's Dialog.Foreground
        /// brush, and an opaque bubble gets near-black text. The last fallback is reached only for
        /// a background that is not a SolidColorBrush, and MessageBorderBackground never returns
        /// one.
        /// </summary>
        public Brush MessageForeground => IsSystem && IsError
                        ? new SolidColorBrush((Color)(Application.Current.Resources[@"Chat.System.Err"]))
                        : (MessageBorderBackground is SolidColorBrush s)
                            ? (s.Color.A == 0)
                                ? Application.Current.Resources[@"Dialog.Foreground"] as SolidColorBrush
                                : new SolidColorBrush(Color.FromRgb(28, 28, 28))
                            : Application.Current.Resources[@"Dialog.Foreground"] as SolidColorBrush;

        public DateTime ArrivedTime { get; set; }

        /// <summary>
        /// Fixed year-month-day pattern with a 24-hour clock.
        /// </summary>
        public string DisplayTime => ArrivedTime.ToString(@"yyyy-MM-dd HH:mm:ss");

        public double DisplayTimeFontSize => (double)(Application.Current.FindResource(@"Text.Body.03.FontSize"));

        public FontFamily DisplayTimeFontFamily => (FontFamily)(Application.Current.FindResource(@"Text.Body.03.FontFamily"));

        public FontWeight DisplayTimeFontWeight => (FontWeight)(Application.Current.FindResource(@"Text.Body.03.FontWeight"));

        public double MenuFontSize => (double)(Application.Current.FindResource(@"Menu.FontSize"));

        public FontFamily MenuFontFamily => (FontFamily)(Application.Current.FindResource(@"Menu.FontFamily"));

        public FontWeight MenuFontWeight => (FontWeight)(Application.Current.FindResource(@"Menu.FontWeight"));

        public Brush MenuForeground => (SolidColorBrush)(Application.Current.FindResource(@"Menu.Static.Foreground"));

        public Brush MenuBackground => (SolidColorBrush)(Application.Current.FindResource(@"Menu.Static.Background"));

        public Brush MenuItemBackground => (SolidColorBrush)(Application.Current.FindResource(@"MenuItem.Highlight.Background"));

        public bool FromSelf
        {
            get => _fromSelf;
            // Only ViewHorizontalAlignment is announced alongside FromSelf on change; the other properties that
            // depend on FromSelf raise no notification, so bindings to them don't update if it is
            // changed after binding.
            set
            {
                if (SetProperty(ref _fromSelf, value))
                    OnPropertyChanged(nameof(ViewHorizontalAlignment));
            }
        }

        /// <summary>
        /// Defaults to true, so a new item is laid out as an own message until FromSelf is changed.
        /// </summary>
        private bool _fromSelf = true;
    }
}
