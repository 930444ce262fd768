/*
 * One employee's pay result for a payroll period: attendance totals, pay components and fixed
 * compensation totals. Gross and net pay are derived from these each time they are read, so they
 * are never stored.
 */
using System;

namespace PayrollApp.Models
{
    public class PayrollEntry
    {
        public int     Id               { get; set; }
        public int     PayrollPeriodId  { get; set; }
        public int     EmployeeId       { get; set; }
        public Employee Employee        { get; set; }

        // ── Attendance summary ────────────────────────────────────────────
        public double TotalWorkedHours    { get; set; }
        public double TotalLateMinutes    { get; set; }
        public double TotalEarlyLeave     { get; set; }
        public double TotalOvertimeHours  { get; set; }
        public int    DaysPresent         { get; set; }
        public int    DaysAbsent          { get; set; }
        public int    DaysLeave           { get; set; }
        public int    DaysHoliday         { get; set; }

        // ── Pay calculations ──────────────────────────────────────────────
        public decimal BasePay            { get; set; }
        public decimal OvertimePay        { get; set; }
        public decimal LateDeduction      { get; set; }
        public decimal EarlyLeaveDeduct   { get; set; }
        public decimal AbsenceDeduction   { get; set; }
        public decimal OtherDeductions    { get; set; }
        public decimal OtherBonuses       { get; set; }

        // Structured compensation totals
        public decimal TotalAllowances      { get; set; }
        public decimal TotalDeductionsFixed { get; set; }

        /// <summary>
        /// Example: base 1000, overtime 50, no bonuses and allowances of 200 give a gross of 1250.
        /// </summary>
        public decimal GrossPay           => BasePay + OvertimePay + OtherBonuses + TotalAllowances;
        /// <summary>
        /// Continuing the example: late 10, absence 100 and fixed deductions 40, with no other
        /// deductions, give a net of 1100; the result is not floored, so it can be negative.
        /// </summary>
        public decimal NetPay             => GrossPay
                                            - LateDeduction - EarlyLeaveDeduct
                                            - AbsenceDeduction - OtherDeductions
                                            - TotalDeductionsFixed;

        public string  Notes             { get; set; }
        /// <summary>
        /// Defaults to the local time at which the object is created.
        /// </summary>
        public DateTime GeneratedAt       { get; set; } = DateTime.Now;
    }
}
