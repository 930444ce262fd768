/*
 * Formats a minute count as hours-and-minutes text such as "2h 5m", or returns "-" when the value
 * is null or does not parse as a number.
 */
using System;
using System.Globalization;
using System.Windows.Data;

namespace PayrollApp.Helpers
{
    public class MinutesToHoursConverter : IValueConverter
    {
        public object Convert(object value, Type t, object p, CultureInfo c)
        {
            if (value != null && double.TryParse(value.ToString(), out double minutes))
            {
                // Both parts truncate toward zero: 125.9 gives h=2 and m=5, shown as "2h 5m"; 45
                // gives h=0, so only "45m" is shown.
                int h = (int)(minutes / 60);
                int m = (int)(minutes % 60);
                return h > 0 ? $"{h}h {m}m" : $"{m}m";
            }
            return "-";
        }
        public object ConvertBack(object v, Type t, object p, CultureInfo c)
            => throw new NotSupportedException();
    }
}
