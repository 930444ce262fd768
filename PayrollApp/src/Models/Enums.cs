/*
 * Enumerations shared by the payroll models for roles, pay cycles, attendance, compensation,
 * shifts, overtime, leave and absence deduction.
 */
namespace PayrollApp.Models;

public enum UserRole { Admin, Timekeeper, Employee }

public enum PayCycle { Weekly, BiWeekly, Monthly }

public enum PayType { Hourly, Monthly }

public enum AttendanceStatus
{
    Present,
    Absent,
    Holiday,
    Leave,
    HalfDay,
}

public enum CompensationType { Allowance, Deduction }
/// <summary>
/// Explicit values put allowance-like items at 0–3 and deduction-like items at 10–14, with Other at
/// 99.
/// </summary>
public enum CompensationCategory { Housing = 0, Transportation = 1, ShiftAllowance = 2, WorkRelated = 3, HealthInsurance = 10, SocialInsurance = 11, IncomeTax = 12, EmployeeRelated = 13, SavingPlan = 14, Other = 99 }

public enum ShiftType { SingleShift, DoubleShift }

public enum OvertimeStatus { Pending, Approved, Rejected }

public enum LeaveType { Annual, AnnualPersonalWork, SickLeave }

public enum LeaveStatus { Pending, Approved, Rejected, Cancelled }

public enum AbsenceDeductMode { PerWorkday, PerHour }
