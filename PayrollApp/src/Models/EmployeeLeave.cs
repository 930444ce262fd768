/*
 * Models leave requests and yearly leave balances. EmployeeLeave carries a request's type, dates,
 * day count, approval details and display labels. LeaveBalance tracks annual and sick entitlements
 * against days used for one year and derives the remaining days by subtraction.
 */
using System;

namespace PayrollApp.Models
{
    public class EmployeeLeave
    {
        public int      Id          { get; set; }
        public int      EmployeeId  { get; set; }
        public Employee Employee    { get; set; }

        public LeaveType   Type   { get; set; }
        public LeaveStatus Status { get; set; }

        public DateTime StartDate   { get; set; }
        public DateTime EndDate     { get; set; }
        /// <summary>
        /// WorkingDays is stored separately; nothing here derives it from StartDate and EndDate.
        /// </summary>
        public int      WorkingDays { get; set; }
        public string   Reason      { get; set; }

        public string    Notes      { get; set; }
        public string    ApprovedBy { get; set; }
        public DateTime? ApprovedOn { get; set; }
        /// <summary>
        /// Defaults to the local date and time at which the object is created.
        /// </summary>
        public DateTime  AppliedOn  { get; set; } = DateTime.Now;

        /// <summary>
        /// Only AnnualPersonalWork counts as unpaid; every other type, including SickLeave, is
        /// paid.
        /// </summary>
        public bool IsPaid      => Type != LeaveType.AnnualPersonalWork;
        /// <summary>
        /// Each of these three flags tests one status, so a Cancelled leave has all three set to
        /// false.
        /// </summary>
        public bool IsPending   => Status == LeaveStatus.Pending;
        public bool IsApproved  => Status == LeaveStatus.Approved;
        public bool IsRejected  => Status == LeaveStatus.Rejected;

        public string StatusLabel => Status switch
        {
            LeaveStatus.Pending   => "⏳ Pending",
            LeaveStatus.Approved  => "✅ Approved",
            LeaveStatus.Rejected  => "❌ Rejected",
            LeaveStatus.Cancelled => "🚫 Cancelled",
            _                     => Status.ToString()
        };

        public string TypeLabel => Type switch
        {
            LeaveType.Annual             => "Annual Leave",
            LeaveType.AnnualPersonalWork => "Personal Work (Unpaid)",
            LeaveType.SickLeave          => "Sick Leave",
            _                            => Type.ToString()
        };
    }

    public class LeaveBalance
    {
        public int      Id          { get; set; }
        public int      EmployeeId  { get; set; }
        public Employee Employee    { get; set; }
        public int      Year        { get; set; }

        /// <summary>
        /// These defaults match Employee's entitlements of 21 annual and 14 sick days, but they are
        /// separate values and nothing here copies one to the other.
        /// </summary>
        public decimal AnnualEntitlement { get; set; } = 21;
        public decimal AnnualUsed        { get; set; }
        /// <summary>
        /// Not clamped: an entitlement of 21 with 23 days used gives -2.
        /// </summary>
        public decimal AnnualRemaining   => AnnualEntitlement - AnnualUsed;

        public decimal SickEntitlement   { get; set; } = 14;
        public decimal SickUsed          { get; set; }
        public decimal SickRemaining     => SickEntitlement - SickUsed;

        // Unpaid days counted this year
        public decimal UnpaidDays { get; set; }
    }
}
