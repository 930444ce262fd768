/*
 * A named pay period with start and end dates, a cycle, its payroll entries and lock details.
 */
using System;
using System.Collections.Generic;

namespace PayrollApp.Models
{
    public class PayrollPeriod
    {
        public int       Id        { get; set; }
        public string    Name      { get; set; }
        public DateTime  StartDate { get; set; }
        public DateTime  EndDate   { get; set; }
        public PayCycle  Cycle     { get; set; }
        /// <summary>
        /// Starts as an empty list, so Entries is not null unless it is set to null.
        /// </summary>
        public List<PayrollEntry> Entries { get; set; } = new();

        // ── Period lock ───────────────────────────────────────────────────
        public bool     IsLocked    { get; set; }
        public DateTime? LockedAt   { get; set; }
        public string   LockedBy    { get; set; }

        /// <summary>
        /// Only the end date shows the year, and a locked period gets a trailing [LOCKED] marker.
        /// </summary>
        public override string ToString() =>
            $"{Name} ({StartDate:MMM dd} – {EndDate:MMM dd, yyyy}){(IsLocked ? " [LOCKED]" : "")}";
    }
}
