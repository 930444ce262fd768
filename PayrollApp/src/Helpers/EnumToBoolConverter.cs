/*
 * Converts an enum value to true when its string form equals the converter parameter's string
 * form, so a bool control can stand for one enum member.
 */
using System;
using System.Globalization;
using System.Windows.Data;

namespace PayrollApp.Helpers
{
    public class EnumToBoolConverter : IValueConverter
    {
        public object Convert(object value, Type t, object p, CultureInfo c)
            => value?.ToString() == p?.ToString();
        /// <summary>
        /// A true value parses the parameter into the target enum type; false returns
        /// Binding.DoNothing, so the source keeps its value.
        /// </summary>
        public object ConvertBack(object value, Type t, object p, CultureInfo c)
            => value is bool b && b ? Enum.Parse(t, p.ToString()) : Binding.DoNothing;
    }
}
