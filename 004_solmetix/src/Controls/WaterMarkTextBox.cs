using System.Windows.Controls;
using System.Windows.Data;

namespace solmetix.Main
{
    /// <summary>
    /// A text box with a watermark, such as the email box of a service desk or feedback tab;
    /// BindingExpression is the binding of its text, null until the view has bound it.
    /// </summary>
    public class WaterMarkTextBox : TextBox
    {
        public BindingExpression BindingExpression => GetBindingExpression(TextProperty);
    }
}
