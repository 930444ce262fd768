using System.Collections.Generic;
using PayrollApp.Data;
using PayrollApp.ViewModels;
using Xunit;

namespace PayrollApp.Tests
{
    /// <summary>
    /// The schedule form's hours preview, as ScheduleView shows it while the times are edited.
    /// </summary>
    public class ScheduleViewModelTests
    {
        [Fact]
        public void EditingTheForm_RefreshesTheDailyHoursPreview()
        {
            var vm      = new ScheduleViewModel(new ScheduleRepository(), new EmployeeRepository());
            var changed = new List<string>();
            vm.PropertyChanged += (s, e) => changed.Add(e.PropertyName);

            vm.S1Start   = new System.TimeSpan(8, 0, 0);
            vm.S1End     = new System.TimeSpan(17, 0, 0);
            vm.BreakMins = 60;

            Assert.Contains(nameof(ScheduleViewModel.DailyHoursPreview), changed);
            Assert.Equal($"{8.0:F2} hrs / day expected", vm.DailyHoursPreview);
        }
    }
}
