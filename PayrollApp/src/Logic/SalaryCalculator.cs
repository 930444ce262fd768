using PayrollApp.Models;
using System;
using System.Collections.Generic;
using System.Linq;

namespace PayrollApp.Logic
{
    /// <summary>
    /// Builds one employee's payroll entry for a period from the attendance records (absent
    /// records included for scheduled days with none) and the approved paid leave days.
    /// </summary>
    public static class SalaryCalculator
    {
        public static PayrollEntry CalculatePayrollEntry(Employee emp, WorkSchedule sched, List<AttendanceRecord> records,
            AppSettings settings, PayrollPeriod period, int approvedLeaves)
        {
            settings ??= new AppSettings();
            decimal rate = emp.EffectiveHourlyRate;

            // ── Attendance totals ─────────────────────────────────────────
            int absent  = records.Count(r => r.Status == AttendanceStatus.Absent);
            // Approved paid leave excuses absent days, which then count as leave days.
            int covered = Math.Min(absent, Math.Max(0, approvedLeaves));
            double approvedOtMinutes = records.Where(r => r.HasApprovedOT).Sum(r => r.OvertimeMinutes);

            var e = new PayrollEntry
            {
                PayrollPeriodId    = period.Id,
                EmployeeId         = emp.Id,
                Employee           = emp,
                TotalWorkedHours   = records.Sum(r => r.WorkedMinutes) / 60.0,
                TotalLateMinutes   = records.Sum(r => r.LateMinutes),
                TotalEarlyLeave    = records.Sum(r => r.EarlyLeaveMinutes),
                // Only approved overtime is counted, so the hours match the overtime pay.
                TotalOvertimeHours = approvedOtMinutes / 60.0,
                DaysPresent        = records.Count(r => r.Status is AttendanceStatus.Present or AttendanceStatus.HalfDay),
                DaysAbsent         = absent - covered,
                DaysLeave          = records.Count(r => r.Status == AttendanceStatus.Leave) + covered,
                DaysHoliday        = records.Count(r => r.Status == AttendanceStatus.Holiday),
            };

            // ── Base pay ──────────────────────────────────────────────────
            // Monthly staff: the monthly salary, prorated by the plainest rule for shorter cycles
            // (a year of 12 months over 52 weeks: weekly = salary × 12 / 52, bi-weekly = × 12 / 26).
            // Hourly staff: the hours worked less the overtime × the hourly rate; approved overtime
            // is paid below, at the multiplier.
            if (emp.PayType == PayType.Hourly)
                e.BasePay = (decimal)(records.Sum(r => r.WorkedMinutes - r.OvertimeMinutes) / 60.0) * emp.HourlyRate;
            else
                e.BasePay = period.Cycle switch
                {
                    PayCycle.Weekly   => emp.MonthlySalary * 12m / 52m,
                    PayCycle.BiWeekly => emp.MonthlySalary * 12m / 26m,
                    _                 => emp.MonthlySalary
                };

            // ── Overtime and per-minute deductions ────────────────────────
            decimal multiplier = emp.OvertimeMultiplier > 0 ? emp.OvertimeMultiplier : settings.DefaultOvertimeMultiplier;
            decimal latePerMin  = emp.LateDeductionPerMinute       > 0 ? emp.LateDeductionPerMinute       : settings.DefaultLateDeductionPerMinute;
            decimal earlyPerMin = emp.EarlyLeaveDeductionPerMinute > 0 ? emp.EarlyLeaveDeductionPerMinute : settings.DefaultEarlyLeaveDeductionPerMinute;

            e.OvertimePay      = (decimal)(approvedOtMinutes / 60.0) * rate * multiplier;
            e.LateDeduction    = (decimal)e.TotalLateMinutes * latePerMin;
            e.EarlyLeaveDeduct = (decimal)e.TotalEarlyLeave  * earlyPerMin;

            // ── Absence ───────────────────────────────────────────────────
            // Hourly staff are not paid for absent days in the first place, so only monthly staff
            // lose pay for them: per work day, the base pay over the period's scheduled work days;
            // per hour, the schedule's daily hours at the effective hourly rate.
            if (emp.PayType == PayType.Monthly && e.DaysAbsent > 0)
            {
                int workdays = CountScheduledWorkdays(sched, period.StartDate, period.EndDate);
                decimal perDay = settings.AbsenceDeductMode == AbsenceDeductMode.PerHour
                    ? (decimal)(sched.ExpectedDailyMinutes / 60.0) * rate
                    : workdays > 0 ? e.BasePay / workdays : 0m;
                e.AbsenceDeduction = e.DaysAbsent * perDay;
            }

            e.BasePay          = Math.Round(e.BasePay, 2);
            e.OvertimePay      = Math.Round(e.OvertimePay, 2);
            e.LateDeduction    = Math.Round(e.LateDeduction, 2);
            e.EarlyLeaveDeduct = Math.Round(e.EarlyLeaveDeduct, 2);
            e.AbsenceDeduction = Math.Round(e.AbsenceDeduction, 2);
            return e;
        }

        /// <summary>Scheduled work days from one date to another, both included; null means Monday to Friday.</summary>
        public static int CountScheduledWorkdays(WorkSchedule sched, DateTime from, DateTime to)
        {
            sched ??= new WorkSchedule();
            int count = 0;
            for (var d = from.Date; d <= to.Date; d = d.AddDays(1))
                if (sched.IsWorkDay(d.DayOfWeek)) count++;
            return count;
        }
    }
}
