/*
 * Flat data holder for one report line that mixes per-day attendance values with period day
 * counts, pay amounts and statutory deduction totals. It has no logic of its own, so its values
 * come only from whatever fills it.
 */
using System;

namespace PayrollApp.ViewModels
{
    public class ReportRow
    {
        public string EmployeeCode { get; set; }
        public string EmployeeName { get; set; }
        public string Department { get; set; }
        public DateTime Date { get; set; }
        public string ClockIn { get; set; }
        public string ClockOut { get; set; }
        public double WorkedHours { get; set; }
        public double LateMinutes { get; set; }
        public double EarlyLeave { get; set; }
        public double OTHours { get; set; }
        public string Status { get; set; }
        public int DaysLate { get; set; }
        public int DaysEarlyLeave { get; set; }
        public int DaysOT { get; set; }
        public int DaysPresent { get; set; }
        public int DaysAbsent { get; set; }
        public decimal BasePay { get; set; }
        public decimal OvertimePay { get; set; }
        public decimal Deductions { get; set; }
        public decimal GrossPay { get; set; }
        public decimal NetPay { get; set; }
        public string AuthorityName { get; set; }
        public decimal EmployeeDeduction { get; set; } = 0m;
        public decimal EmployerContribution { get; set; } = 0m;
        public decimal TotalEmployeeDeduction { get; set; } = 0m;
        public decimal TotalEmployerContribution { get; set; } = 0m;
        public decimal TotalTaxLiability { get; set; } = 0m;
        /// <summary>
        /// Plain text rather than structured data, so it is meant for display as it stands.
        /// </summary>
        public string SchemeBreakdown { get; set; }
    }
}
