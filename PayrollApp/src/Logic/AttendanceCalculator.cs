using PayrollApp.Models;
using System;

namespace PayrollApp.Logic
{
    /// <summary>
    /// Works out one attendance record's minutes from its punches and the employee's schedule.
    /// The record is changed in place; the caller saves it. Status is left as the caller set it.
    /// </summary>
    public static class AttendanceCalculator
    {
        public static void Calculate(AttendanceRecord rec, WorkSchedule sched, int graceMinutes)
        {
            double oldOvertime = rec.OvertimeMinutes;
            bool   workDay     = sched.IsWorkDay(rec.WorkDate.DayOfWeek);
            var    start       = rec.WorkDate.Date + sched.ScheduledStartTime;
            var    end         = rec.WorkDate.Date + sched.ScheduledEndTime;

            rec.WorkedMinutes     = 0;
            rec.LateMinutes       = 0;
            rec.EarlyLeaveMinutes = 0;
            rec.OvertimeMinutes   = 0;

            // ── Lateness: none within the grace period, and the grace is left out beyond it ──
            // e.g. 09:12 against 09:00 with 5 minutes grace gives 7 minutes late.
            if (workDay && rec.ClockIn.HasValue)
            {
                double late = (rec.ClockIn.Value - start).TotalMinutes;
                if (late > graceMinutes) rec.LateMinutes = late - graceMinutes;
            }

            // A clock-in alone sets the lateness alone.
            if (rec.ClockIn.HasValue && rec.ClockOut.HasValue)
            {
                rec.WorkedMinutes = Math.Max(0, (rec.ClockOut.Value - rec.ClockIn.Value).TotalMinutes - rec.BreakMinutes);

                if (workDay)
                {
                    rec.EarlyLeaveMinutes = Math.Max(0, (end - rec.ClockOut.Value).TotalMinutes);
                    rec.OvertimeMinutes   = Math.Max(0, rec.WorkedMinutes - sched.ExpectedDailyMinutes);
                }
                else
                    rec.OvertimeMinutes = rec.WorkedMinutes;   // all time worked on a day off
            }

            rec.IsWeekendOT = !workDay && rec.OvertimeMinutes > 0;
            // Approvals are preserved when the OT amount is unchanged; a new amount needs a new approval.
            if (rec.OvertimeMinutes != oldOvertime) rec.OvertimeStatus = OvertimeStatus.Pending;
        }
    }
}
