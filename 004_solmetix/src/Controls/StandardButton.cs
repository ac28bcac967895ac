using System.Windows;
using System.Windows.Controls;

namespace solmetix.Controls
{
    /// <summary>
    /// The app's plain push button. Text, when set, becomes the button's content, so a caption can be
    /// given either as Text or as Content.
    /// </summary>
    public class StandardButton : Button
    {
        public static readonly DependencyProperty TextProperty = DependencyProperty.Register("Text", typeof(string),
           typeof(StandardButton), new PropertyMetadata("", OnTextChanged));

        public string Text
        {
            get { return (string)this.GetValue(TextProperty); }
            set { this.SetValue(TextProperty, value); }
        }

        static void OnTextChanged(DependencyObject obj, DependencyPropertyChangedEventArgs args)
        {
            if (obj is StandardButton button)
                button.Content = args.NewValue;
        }
    }
}
