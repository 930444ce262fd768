/*
 * A reusable weekly schedule made of worked weekdays, one or two shift windows, a break length and
 * a default flag. IsWorkDay answers for each weekday. ExpectedDailyMinutes and the scheduled start
 * and end times derive the shape of a day from the shift fields and ShiftType.
 */
using System;

namespace PayrollApp.Models
{
    public class WorkSchedule
    {
        public int    Id          { get; set; }
        public string Name        { get; set; }
        public string Description { get; set; }

        // ── Work week ─────────────────────────────────────────────────────
        public bool WorksMonday    { get; set; } = true;
        public bool WorksTuesday   { get; set; } = true;
        public bool WorksWednesday { get; set; } = true;
        public bool WorksThursday  { get; set; } = true;
        public bool WorksFriday    { get; set; } = true;
        /// <summary>
        /// The weekday defaults give a Monday-to-Friday week.
        /// </summary>
        public bool WorksSaturday  { get; set; } = false;
        public bool WorksSunday    { get; set; } = false;

        // ── Shift times ───────────────────────────────────────────────────
        public TimeSpan  Shift1Start { get; set; } = new TimeSpan(9, 0, 0);
        /// <summary>
        /// The second-shift times below are read only when ShiftType is DoubleShift.
        /// </summary>
        public TimeSpan  Shift1End   { get; set; } = new TimeSpan(17, 0, 0);
        public TimeSpan  Shift2Start { get; set; } = new TimeSpan(16, 0, 0);
        public TimeSpan  Shift2End   { get; set; } = new TimeSpan(19, 0, 0);
        public ShiftType ShiftType   { get; set; }
        public int       BreakMinutes { get; set; } = 0;

        public bool IsDefault { get; set; }

        /// <summary>Returns true if the given day-of-week is a scheduled work day.</summary>
        public bool IsWorkDay(DayOfWeek day) => day switch
        {
            DayOfWeek.Monday    => WorksMonday,
            DayOfWeek.Tuesday   => WorksTuesday,
            DayOfWeek.Wednesday => WorksWednesday,
            DayOfWeek.Thursday  => WorksThursday,
            DayOfWeek.Friday    => WorksFriday,
            DayOfWeek.Saturday  => WorksSaturday,
            DayOfWeek.Sunday    => WorksSunday,
            _                   => false
        };

        /// <summary>Total expected paid minutes for a full working day.</summary>
        public double ExpectedDailyMinutes
        {
            get
            {
                // Example: the default 9:00–17:00 shift gives 480 minutes, and a 60-minute break
                // leaves 420; with DoubleShift the default 16:00–19:00 second shift adds 180. A
                // shift ending at or before its start adds zero or negative minutes, and the
                // result is floored at 0.
                double m = (Shift1End - Shift1Start).TotalMinutes;
                if (ShiftType == ShiftType.DoubleShift)
                    m += (Shift2End - Shift2Start).TotalMinutes;
                return Math.Max(0, m - BreakMinutes);
            }
        }

        public TimeSpan ScheduledStartTime => Shift1Start;
        /// <summary>
        /// A double shift ends at Shift2End and a single shift at Shift1End; the start is always
        /// Shift1Start.
        /// </summary>
        public TimeSpan ScheduledEndTime => ShiftType == ShiftType.DoubleShift ? Shift2End : Shift1End;

        public override string ToString() => Name;
    }
}
