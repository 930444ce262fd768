/*
 * Report kinds that view models handle, from attendance through statutory compliance.
 */
namespace PayrollApp.ViewModels;

public enum ReportType { Attendance, LateSummary, Overtime, Salary, PayrollTax, StatutoryCompliance }
