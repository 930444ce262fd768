namespace PayrollApp.Models
{
    /// <summary>
    /// Company-wide payroll calculation settings.
    /// </summary>
    public class AppSettings
    {
        // ── Company ───────────────────────────────────────────────────────

        public string CompanyName      { get; set; } = "My Company";
        public string CompanyLogo      { get; set; }
        public string ConnectionString { get; set; }

        /// <summary>
        /// Has no initializer, so it starts at the enum's first (zero) member.
        /// </summary>
        public AbsenceDeductMode AbsenceDeductMode { get; set; }

        // ── Default rates ─────────────────────────────────────────────────

        /// <summary>Default late deduction per minute.  Default: 0.5 /min.</summary>
        public decimal DefaultLateDeductionPerMinute       { get; set; } = 0.5m;

        /// <summary>Default early-leave deduction per minute.  Default: 0.5 /min.</summary>
        public decimal DefaultEarlyLeaveDeductionPerMinute { get; set; } = 0.5m;

        /// <summary>
        /// Default overtime multiplier.
        /// 1.5 = time-and-a-half.
        /// 2.0 = double-time.
        /// </summary>
        public decimal DefaultOvertimeMultiplier           { get; set; } = 1.5m;

        // ── Shift settings ────────────────────────────────────────────────

        /// <summary>Default grace period in minutes before lateness is recorded.
        /// Set to 0 for no grace.</summary>
        public int DefaultGracePeriodMinutes               { get; set; } = 5;

        // ── Payroll period ────────────────────────────────────────────────

        /// <summary>Default pay cycle used when creating a new payroll period.</summary>
        public PayCycle DefaultPayCycle                    { get; set; } = PayCycle.Monthly;

        // ── Notifications ─────────────────────────────────────────────────

        /// <summary>Whether employees receive automatic lateness notifications.</summary>
        public bool   EnableLateNotifications { get; set; } = true;

        /// <summary>Minutes of lateness before notification is sent.</summary>
        public int    LateNotificationAfterMinutes { get; set; } = 15;
    }
}
