using System;
using System.Globalization;
using System.Windows.Data;

namespace solmetix.Controls
{
    /// <summary>
    /// Joins a radio button's IsChecked to a member that holds a number: the radio is checked when
    /// the member equals the binding's ConverterParameter, and checking it writes that number back.
    /// Unchecking writes nothing, as the radio checked in its place writes its own.
    /// </summary>
    public class RadioValueConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            return value != null && value.ToString() == parameter?.ToString();
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            return value is bool isChecked && isChecked ? int.Parse(parameter.ToString()) : Binding.DoNothing;
        }
    }
}
