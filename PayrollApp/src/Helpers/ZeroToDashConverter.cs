using System;
using System.Globalization;
using System.Windows.Data;

namespace PayrollApp.Helpers
{
    /// <summary>
    /// Shows "–" when value is zero, otherwise shows the formatted value.
    /// Used on attendance deduction/overtime columns to reduce visual noise.
    /// </summary>
    public class ZeroToDashConverter : IValueConverter
    {
        public object Convert(object value, Type t, object p, CultureInfo c)
        {
            // Doubles show one decimal place and decimals show grouped two decimal places. Any
            // other type falls back to ToString.
            if (value is double d)
                return d == 0 ? "–" : d.ToString("F1");
            if (value is decimal dec)
                return dec == 0 ? "–" : dec.ToString("N2");
            return value?.ToString() ?? "–";
        }
        public object ConvertBack(object v, Type t, object p, CultureInfo c)
            => throw new NotSupportedException();
    }
}
