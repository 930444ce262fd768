using System;
using System.Globalization;
using System.Windows;
using System.Windows.Data;

namespace PayrollApp.Helpers
{
    /// <summary>
    /// Converts null → Visible, non-null → Collapsed.
    /// Use this for the "No payslip" placeholder panel so it shows
    /// when SelectedEntry is null and hides when one is set.
    /// </summary>
    public class NullToVisibilityConverter : IValueConverter
    {
        /// <summary>
        /// Only an actual null shows the element. Empty strings and zero count as non-null.
        /// </summary>
        public object Convert(object value, Type t, object p, CultureInfo c)
            => value == null ? Visibility.Visible : Visibility.Collapsed;
        public object ConvertBack(object v, Type t, object p, CultureInfo c)
            => throw new NotSupportedException();
    }
}
