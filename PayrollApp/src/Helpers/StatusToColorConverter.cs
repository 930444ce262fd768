using System;
using System.Globalization;
using System.Windows;
using System.Windows.Data;

namespace PayrollApp.Helpers
{
    /// <summary>
    /// Converts attendance status string → row background color.
    /// </summary>
    public class StatusToColorConverter : IValueConverter
    {
        /// <summary>
        /// Returns colour strings rather than brushes, so it relies on the binding target
        /// converting them. Unknown statuses are transparent.
        /// </summary>
        public object Convert(object value, Type t, object p, CultureInfo c)
            => value?.ToString() switch
            {
                "Present" => "#F0FFF4",  // soft green
                "Absent"  => "#FFF1F2",  // soft red
                "Holiday" => "#FFFBEB",  // soft amber
                "Leave"   => "#EFF6FF",  // soft blue
                _         => "Transparent"
            };
        public object ConvertBack(object value, Type t, object p, CultureInfo c)
            => value is true && p != null ? Enum.Parse(p.GetType(), p.ToString()) : Binding.DoNothing;
    }
}
