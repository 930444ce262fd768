/*
 * Holds one employee's attendance for a single work date: clock times, break, status, minute
 * figures that are set on the record rather than computed by it, overtime approval state and a
 * lock flag. The derived properties read OvertimeMinutes together with OvertimeStatus, so overtime
 * counts as pending or approved only when its minutes are positive.
 */
using System;

namespace PayrollApp.Models
{
    public class AttendanceRecord
    {
        public int            Id         { get; set; }
        public int            EmployeeId { get; set; }
        public Employee       Employee   { get; set; }

        public DateTime  WorkDate     { get; set; }
        /// <summary>
        /// Both clock times are nullable, so a day can have no clock-in or clock-out; ToString then
        /// formats the missing time as empty text.
        /// </summary>
        public DateTime? ClockIn      { get; set; }
        public DateTime? ClockOut     { get; set; }
        public int       BreakMinutes { get; set; }

        public AttendanceStatus Status  { get; set; }
        public string           Notes   { get; set; }

        // ── Calculated fields ─────────────────────────────────────────────
        public double WorkedMinutes    { get; set; }
        public double LateMinutes      { get; set; }
        public double EarlyLeaveMinutes { get; set; }
        public double OvertimeMinutes  { get; set; }

        // ── Overtime approval workflow ────────────────────────────────────
        public OvertimeStatus OvertimeStatus { get; set; }

        /// <summary>
        /// True if this record's date fell on a non-scheduled work day
        /// and OT was awarded.
        /// </summary>
        public bool IsWeekendOT { get; set; }

        // ── Period lock ───────────────────────────────────────────────────
        public bool IsLocked { get; set; }

        /// <summary>
        /// Both flags need positive OvertimeMinutes, so an Approved status on a day with zero
        /// overtime still reads as not approved.
        /// </summary>
        public bool   HasPendingOT  => OvertimeMinutes > 0 && OvertimeStatus == OvertimeStatus.Pending;
        public bool   HasApprovedOT => OvertimeMinutes > 0 && OvertimeStatus == OvertimeStatus.Approved;

        /// <summary>
        /// Shows a dash whenever overtime is zero or negative, whatever the status; a status not
        /// listed falls back to its enum name.
        /// </summary>
        public string OvertimeStatusLabel => OvertimeMinutes <= 0 ? "—"
            : OvertimeStatus switch
              {
                  OvertimeStatus.Pending  => "⏳ Pending",
                  OvertimeStatus.Approved => "✅ Approved",
                  OvertimeStatus.Rejected => "❌ Rejected",
                  _                       => OvertimeStatus.ToString()
              };

        /// <summary>
        /// When Employee is null, the name part is left blank instead of throwing.
        /// </summary>
        public override string ToString()
            => $"{WorkDate:yyyy-MM-dd} | {Employee?.FullName} | In:{ClockIn:HH:mm} Out:{ClockOut:HH:mm}";
    }
}
