/*
 * Employee record combining identity, pay structure, leave entitlements, deduction and grace
 * settings, an optional work schedule, employment status and login data. EffectiveHourlyRate turns
 * either pay type into one hourly figure. Everything else is settable state with defaults.
 */
using System;

namespace PayrollApp.Models
{
    public class Employee
    {
        public int      Id              { get; set; }
        public string   EmployeeCode    { get; set; }
        public string   FullName        { get; set; }
        public string   NationalId      { get; set; }  // Civil ID
        public string   Nationality     { get; set; }
        public string   Department      { get; set; }
        public string   Position        { get; set; }
        public string   Phone           { get; set; }
        public string   Email           { get; set; }
        public decimal  HourlyRate      { get; set; }

        // ── Salary structure ──────────────────────────────────────────────
        public PayType PayType { get; set; } = PayType.Monthly;
        public decimal MonthlySalary { get; set; }

        /// <summary>
        /// OT multiplier for this employee.
        /// 1.5 = time-and-a-half, 2.0 = double-time.
        /// </summary>
        public decimal OvertimeMultiplier { get; set; } = 1.5m;

        // ── Leave entitlements ────────────────────────────────────────────
        public decimal AnnualLeaveEntitlement { get; set; } = 21;  // working days/year
        public decimal SickLeaveEntitlement   { get; set; } = 14;  // working days/year

        // ── Effective hourly rate ─────────────────────────────────────────
        // Monthly-paid employees: MonthlySalary / 176 hours per month.
        public decimal EffectiveHourlyRate
        {
            get
            {
                // Hourly employees use HourlyRate as is, and MonthlySalary is ignored for them; a
                // monthly salary of zero or less gives 0 instead of a negative rate.
                if (PayType == PayType.Hourly) return HourlyRate;
                if (MonthlySalary <= 0) return 0m;
                // Uses a fixed divisor of 176 hours a month: a salary of 880 gives 5 per hour,
                // whatever the work schedule or the length of the month.
                return MonthlySalary / 176m;
            }
        }

        // ── Deduction settings ────────────────────────────────────────────
        public decimal LateDeductionPerMinute       { get; set; }
        public decimal EarlyLeaveDeductionPerMinute { get; set; }
        /// <summary>
        /// The two deduction rates start at zero, but the grace period defaults to 5 minutes.
        /// </summary>
        public int     GracePeriodMinutes           { get; set; } = 5;

        // ── Work schedule ─────────────────────────────────────────────────
        /// <summary>
        /// The WorkSchedule template assigned to this employee.
        /// </summary>
        public int?         WorkScheduleId { get; set; }
        /// <summary>
        /// WorkScheduleId is nullable, so an employee may have no schedule, and this navigation can
        /// then be null.
        /// </summary>
        public WorkSchedule WorkSchedule   { get; set; }

        // ── Status & access ───────────────────────────────────────────────
        public bool     IsActive        { get; set; } = true;
        /// <summary>
        /// Defaults to the date on which the object is created.
        /// </summary>
        public DateTime HireDate        { get; set; } = DateTime.Today;
        public DateTime? TerminationDate { get; set; }

        public string Username     { get; set; }
        public string PasswordHash { get; set; }
        public UserRole Role       { get; set; } = UserRole.Employee;

        public override string ToString() => $"{EmployeeCode} – {FullName}";
    }
}
