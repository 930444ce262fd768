using System;
using System.Windows;
using System.Windows.Controls;
using PayrollApp.Data;
using PayrollApp.ViewModels;

namespace PayrollApp.Views
{
    public partial class ScheduleView : UserControl
    {
        private ScheduleViewModel? VM => DataContext as ScheduleViewModel;

        public ScheduleView()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Commits a time when the box loses focus. Text that does not parse leaves the view model
        /// unchanged, and because the binding is one-way the box keeps the rejected text.
        /// </summary>
        private void TimeBox_LostFocus(object sender, RoutedEventArgs e)
        {
            if (VM == null) return;
            var tb = sender as TextBox;
            if (tb == null) return;
            // Tries the exact "hh:mm" form first, e.g. "08:30", then a bare hour, e.g. "8" for
            // 08:00, then the general TimeSpan parse, which must stay under a day.
            if (TimeSpan.TryParseExact(tb.Text, new[] { "hh\\:mm", "%h" }, null, out var ts) ||
                (TimeSpan.TryParse(tb.Text, out ts) && ts < TimeSpan.FromDays(1)))
            {
                // The Tag names which shift boundary this box sets. An unknown tag is ignored.
                switch (tb.Tag?.ToString())
                {
                    case "S1Start": VM.S1Start = ts; break;
                    case "S1End": VM.S1End = ts; break;
                    case "S2Start": VM.S2Start = ts; break;
                    case "S2End": VM.S2End = ts; break;
                }
            }
        }
    }
}
