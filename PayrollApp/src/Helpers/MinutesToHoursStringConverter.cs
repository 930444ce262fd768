using System;
using System.Globalization;
using System.Windows.Data;

namespace PayrollApp.Helpers
{
    /// <summary>
    /// Converts a double minutes value to a decimal-hours string.
    /// e.g. 65 → "1.08 h" (hours, 2 dp)
    /// </summary>
    public class MinutesToHoursStringConverter : IValueConverter
    {
        public object Convert(object value, Type t, object p, CultureInfo c)
        {
            // Only a boxed double works; an int or decimal minutes value displays "-".
            if (value is not double mins) return "-";
            // Uses the current culture, so the decimal separator may be a comma.
            return $"{mins / 60:F2} h";
        }
        public object ConvertBack(object v, Type t, object p, CultureInfo c)
            => throw new NotSupportedException();
    }
}
