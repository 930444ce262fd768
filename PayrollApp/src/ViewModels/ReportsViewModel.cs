/*
 * Drives a reports screen. On activation it fills the employee, period and scheme pick lists. On a
 * run it copies the current filters, builds a DataTable for the chosen report type on a worker
 * thread, sums chosen columns into a one-line summary, and shows both. The finished table is kept
 * so the PDF and Excel commands can write it, and changing the report type drops it.
 * Attendance-based reports filter by employee and date range, while salary, tax and compliance
 * reports read the payroll entries of one period and apply each scheme's employee and employer
 * rates to gross pay.
 */
using MySql;
using PayrollApp.Data;
using PayrollApp.Helpers;
using PayrollApp.Logic;
using PayrollApp.Models;
using PayrollApp.Reports;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Data;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Input;
using Microsoft.Win32;

namespace PayrollApp.ViewModels
{
    /// <summary>
    /// OnActivated reloads every pick list from the repositories each time it is called, so the
    /// lists pick up changes made since the last call.
    /// </summary>
    public class ReportsViewModel : BaseViewModel, IActivatable
    {
        private readonly AttendanceRepository _attRepo;
        private readonly EmployeeRepository _empRepo;
        private readonly PayrollRepository _payRepo;
        private readonly ScheduleRepository _schedRepo;

        /// <summary>
        /// Created here rather than passed in. Activation, the tax and compliance builders and the
        /// tax PDF export all read schemes through it.
        /// </summary>
        private readonly StatutorySchemeRepository _schemeRepo = new StatutorySchemeRepository();


        private DataView? _reportData;
        private bool _isBusy;
        private Employee? _filterEmployee;
        private PayrollPeriod? _filterPeriod;
        /// <summary>
        /// The default range runs from the first day of the current month to today. Setting
        /// FilterFrom later replaces the end date.
        /// </summary>
        private DateTime _filterFrom = new(DateTime.Today.Year, DateTime.Today.Month, 1);
        private DateTime _filterTo = DateTime.Today;
        private ReportType _reportType = ReportType.Attendance;
        private StatutoryScheme? _filterScheme;

        private string? _summaryText;
        /// <summary>
        /// Export writes this table, while ReportData is only its DefaultView for the grid. A
        /// successful run sets both together.
        /// </summary>
        private DataTable? _lastTable;

        public ObservableCollection<Employee> Employees { get; } = new();
        public ObservableCollection<PayrollPeriod> Periods { get; } = new();
        public ObservableCollection<StatutoryScheme> Schemes { get; } = new();
        public DataView? ReportData { get => _reportData; set => SetField(ref _reportData, value); }
        public bool IsBusy { get => _isBusy; set => SetField(ref _isBusy, value); }
        public Employee? FilterEmployee { get => _filterEmployee; set => SetField(ref _filterEmployee, value); }
        public PayrollPeriod? FilterPeriod { get => _filterPeriod; set => SetField(ref _filterPeriod, value); }

        public DateTime FilterFrom
        {
            get => _filterFrom;
            set
            {
                SetField(ref _filterFrom, value);
                if (!string.IsNullOrEmpty(_filterFrom.ToString()))
                {
                    // Every assignment of a start date also sets the end date to seven days after
                    // it, overwriting an end date chosen earlier. A custom end date must therefore
                    // be set after the start date.
                    FilterTo = _filterFrom.AddDays(7);
                }

            }
        }

        public DateTime FilterTo { get => _filterTo; set => SetField(ref _filterTo, value); }
        public StatutoryScheme? FilterScheme { get => _filterScheme; set => SetField(ref _filterScheme, value); }
        public ReportType ReportType
        {
            get => _reportType;
            set
            {
                // Changing the report type hides or shows the scheme filter and clears the shown
                // data, and the table that export would write, until the report is run again.
                SetField(ref _reportType, value);
                // SchemeFilterVisible is computed from ReportType and has no setter, so its change
                // must be raised here for the view to re-read it.
                OnPropertyChanged(nameof(SchemeFilterVisible));
                // Clear stale data so user knows to re-run
                ReportData = null;
                SummaryText = null;
                _lastTable = null;
            }
        }
        /// <summary>
        /// Only the compliance report uses FilterScheme. The tax table always has columns for every
        /// scheme.
        /// </summary>
        public Visibility SchemeFilterVisible =>
    ReportType == ReportType.StatutoryCompliance
        ? Visibility.Visible : Visibility.Collapsed;
        public string? SummaryText { get => _summaryText; set => SetField(ref _summaryText, value); }

        public AsyncRelayCommand RunReportCommand { get; }
        public RelayCommand ExportPdfCommand { get; }
        public RelayCommand ExportExcelCommand { get; }

        public ReportsViewModel(AttendanceRepository attRepo, EmployeeRepository empRepo, PayrollRepository payRepo, ScheduleRepository schedRepo, ScheduleResolver resolver)
        {
            _attRepo = attRepo; _empRepo = empRepo; _payRepo = payRepo; _schedRepo = schedRepo;
            RunReportCommand = new AsyncRelayCommand(RunReportAsync);
            // Both exports stay disabled unless the last successful run returned at least one row.
            // A null table yields null, which does not compare greater than zero.
            ExportPdfCommand = new RelayCommand(ExportPdf, () => _lastTable?.Rows.Count > 0);
            ExportExcelCommand = new RelayCommand(ExportExcel, () => _lastTable?.Rows.Count > 0);
        }

        public void OnActivated()
        {
            Employees.Clear();
            // The placeholder with Id 0 stands for all employees, because the attendance builders
            // treat any empId not above zero as no employee filter.
            Employees.Add(new Employee { Id = 0, FullName = "(All Employees)" });
            foreach (var e in _empRepo.GetAll()) Employees.Add(e);
            // An existing selection is left alone so the chosen filter survives a reload. Only the
            // first activation picks the placeholder.
            if (FilterEmployee == null) FilterEmployee = Employees.First();

            Periods.Clear();
            foreach (var p in _payRepo.GetAllPeriods()) Periods.Add(p);
            // No placeholder is added for periods. With no periods the filter stays null, and
            // payroll-based reports then refuse to run.
            if (FilterPeriod == null) FilterPeriod = Periods.FirstOrDefault();

            Schemes.Clear();
            // Id 0 here means all schemes, since the compliance builder and the tax export only
            // narrow to one scheme when its Id is above zero.
            Schemes.Add(new StatutoryScheme { Id = 0, AuthorityName = "(All Authorities)" });
            foreach (var s in _schemeRepo.GetAll(true))
                Schemes.Add(s);

            if (FilterScheme == null)
                FilterScheme = Schemes.FirstOrDefault();
        }

        private async Task RunReportAsync()
        {
            // Payroll report require a period
            if ((ReportType == ReportType.Salary || ReportType == ReportType.PayrollTax ||
     ReportType == ReportType.StatutoryCompliance) && FilterPeriod == null)
            {
                HandyControl.Controls.MessageBox.Show(
                    "Please select a Payroll Period for this report.",
                    "No Period Selected",
                    MessageBoxButton.OK,
                    MessageBoxImage.Warning);
                return;
            }

            // Payroll report require at least one scheme
            if (ReportType == ReportType.PayrollTax || ReportType == ReportType.StatutoryCompliance)
            {
                // Checks the list loaded at activation and skips the placeholder. The builders
                // later read the schemes again from the repository.
                if (!Schemes.Any(s => s.Id > 0))
                {
                    HandyControl.Controls.MessageBox.Show(
                        "No statutory schemes configured.\n\nAdd at least one scheme in Settings.",
                        "No Schemes",
                        MessageBoxButton.OK,
                        MessageBoxImage.Warning);
                    return;
                }
            }

            // Capture all UI state before going to background thread
            var type = ReportType;
            // A null employee becomes Id 0, which the attendance builders read as all employees.
            // Payroll-based reports never reach this point with a null period, because of the
            // check above.
            int empId = FilterEmployee?.Id ?? 0;
            int periodId = FilterPeriod?.Id ?? 0;
            DateTime from = FilterFrom;
            DateTime to = FilterTo;
            StatutoryScheme? scheme = FilterScheme;

            // Yield to dispatcher so the button's IsEnabled + spinner
            // update are painted before we start doing work
            await Task.Delay(50);
            // The wait cursor is cleared in finally, so it is reset whether the run succeeds or
            // throws.
            Mouse.OverrideCursor = Cursors.Wait;

            IsBusy = true;
            ReportData = null;
            SummaryText = null;

            try
            {
                // Build table + compute summary
                var result = await Task.Run(() =>
                {
                    DataTable table = BuildTable(type, empId, periodId, from, to, scheme);
                    string summary = CalculateSummaryText(table, type);
                    return new ReportResult { Table = table, Summary = summary };
                });

                // _lastTable feeds the export commands' CanExecute, which needs at least one row,
                // so it stays set until a later run replaces it or the report type changes. A
                // failed run leaves the previous table in place.
                _lastTable = result.Table;
                ReportData = result.Table.DefaultView;
                SummaryText = result.Summary;
            }
            catch (Exception ex)
            {
                // An exception thrown on the worker surfaces here through the await. ReportData
                // and SummaryText stay null because they were cleared before the run.
                HandyControl.Controls.MessageBox.Show(
                    "Report failed:\n" + ex.Message, "Error",
                    MessageBoxButton.OK, MessageBoxImage.Error);
            }
            finally
            {
                IsBusy = false;
                Mouse.OverrideCursor = null;
            }
        }

        private DataTable BuildTable(
    ReportType type,
    int empId,
    int periodId,
    DateTime from,
    DateTime to,
    StatutoryScheme? scheme)
        {
            // Each case returns a new table. An unknown report type yields an empty table, which
            // the summary reports as no data.
            return type switch
            {
                ReportType.Attendance => BuildAttendanceTable(empId, from, to),
                ReportType.LateSummary => BuildLateSummaryTable(empId, from, to),
                ReportType.Overtime => BuildOvertimeTable(empId, from, to),
                ReportType.Salary => BuildSalaryTable(periodId),
                ReportType.PayrollTax =>
                    BuildPayrollTaxTable(periodId),
                ReportType.StatutoryCompliance =>
                    BuildComplianceTable(periodId, scheme),
                _ => new DataTable()
            };
        }

        private DataTable BuildAttendanceTable(int empId, DateTime from, DateTime to)
        {
            // Rows are added by position, so the arguments to Rows.Add below must follow this
            // column order.
            var t = Schema(("Code", typeof(string)), ("Employee", typeof(string)), ("Date", typeof(string)),
                ("Clock In", typeof(string)), ("Clock Out", typeof(string)), ("Worked (h)", typeof(double)),
                ("Late (min)", typeof(double)), ("Early Leave (min)", typeof(double)), ("OT (h)", typeof(double)), ("Status", typeof(string)));
            // Use repository directly — returns List<AttendanceRecord>
            var attRecords = empId > 0
    ? _attRepo.GetByEmployee(empId, from, to)
    : _attRepo.GetByDateRange(from, to);

            // Missing clock times show a dash. Worked and overtime minutes become hours rounded to
            // two places, for example 450 minutes gives 7.5.
            foreach (var r in attRecords)
                t.Rows.Add(r.Employee?.EmployeeCode, r.Employee?.FullName, r.WorkDate.ToString("yyyy-MM-dd"),
                    r.ClockIn?.ToString("HH:mm") ?? "—", r.ClockOut?.ToString("HH:mm") ?? "—",
                    Math.Round(r.WorkedMinutes / 60, 2), r.LateMinutes, r.EarlyLeaveMinutes,
                    Math.Round(r.OvertimeMinutes / 60, 2), r.Status.ToString());
            return t;
        }

        private DataTable BuildLateSummaryTable(int empId, DateTime from, DateTime to)
        {
            var t = Schema(("Code", typeof(string)), ("Employee", typeof(string)), ("Days Late", typeof(int)), ("Total Late (min)", typeof(double)), ("Days Early Leave", typeof(int)), ("Total Early (min)", typeof(double)));
            var attRecords = empId > 0
    ? _attRepo.GetByEmployee(empId, from, to)
    : _attRepo.GetByDateRange(from, to);

            // The group key is EmployeeId together with code and name. Days Late counts records
            // with any late minutes and Total Late sums them, so records of 0, 5 and 12 minutes
            // give 2 days and 17 minutes.
            foreach (var grp in attRecords
                .GroupBy(r => new { r.EmployeeId, r.Employee?.EmployeeCode, r.Employee?.FullName }))
                t.Rows.Add(grp.Key.EmployeeCode, grp.Key.FullName,
                    grp.Count(r => r.LateMinutes > 0), grp.Sum(r => r.LateMinutes),
                    grp.Count(r => r.EarlyLeaveMinutes > 0), grp.Sum(r => r.EarlyLeaveMinutes));
            return t;
        }

        private DataTable BuildOvertimeTable(int empId, DateTime from, DateTime to)
        {
            var t = Schema(("Code", typeof(string)), ("Employee", typeof(string)), ("OT Days", typeof(int)), ("Total OT (h)", typeof(double)));
            var attRecords = empId > 0
    ? _attRepo.GetByEmployee(empId, from, to)
    : _attRepo.GetByDateRange(from, to);

            // Records without overtime are dropped before grouping, so employees with no overtime
            // get no row and OT Days counts only days with overtime. For example, 90 and 30
            // minutes give 2 days and 2.0 hours.
            foreach (var grp in attRecords
                .Where(r => r.OvertimeMinutes > 0)
                .GroupBy(r => new { r.EmployeeId, r.Employee?.EmployeeCode, r.Employee?.FullName }))
                t.Rows.Add(grp.Key.EmployeeCode, grp.Key.FullName,
                    grp.Count(), Math.Round(grp.Sum(r => r.OvertimeMinutes) / 60, 2));
            return t;
        }

        private DataTable BuildSalaryTable(int periodId)
        {
            var t = Schema(("Code", typeof(string)), ("Employee", typeof(string)), ("Department", typeof(string)),
                ("Days Present", typeof(int)), ("Days Absent", typeof(int)), ("Worked (h)", typeof(double)),
                ("Late (min)", typeof(double)), ("OT (h)", typeof(double)), ("Basic Pay", typeof(decimal)),
                ("OT Pay", typeof(decimal)), ("Allowances", typeof(decimal)), ("Deductions", typeof(decimal)),
                ("Gross Pay", typeof(decimal)), ("Net Pay", typeof(decimal)));
            // Deductions is the sum of five deduction fields of the entry. Gross Pay and Net Pay
            // are copied as stored, not recomputed here.
            foreach (var e in _payRepo.GetEntriesByPeriod(periodId))
                t.Rows.Add(e.Employee?.EmployeeCode, e.Employee?.FullName, e.Employee?.Department,
                    e.DaysPresent, e.DaysAbsent, Math.Round(e.TotalWorkedHours, 2), Math.Round(e.TotalLateMinutes, 2),
                    Math.Round(e.TotalOvertimeHours, 2), e.BasePay, e.OvertimePay, e.TotalAllowances,
                    e.LateDeduction + e.EarlyLeaveDeduct + e.AbsenceDeduction + e.OtherDeductions + e.TotalDeductionsFixed,
                    e.GrossPay, e.NetPay);
            return t;
        }
        private DataTable BuildPayrollTaxTable(int periodId)
        {
            // Schemes are read once and used both for the columns and for every row, so each row
            // gets a value in each scheme column.
            var schemes = _schemeRepo.GetAll(true);
            var t = new DataTable();
            t.Columns.Add("Code", typeof(string));
            t.Columns.Add("Employee", typeof(string));
            t.Columns.Add("Department", typeof(string));
            t.Columns.Add("Gross Pay", typeof(decimal));

            foreach (var s in schemes)
            {
                // Column names carry the authority name and rates, and the loop below rebuilds the
                // same strings to index the row. AuthorityName must be unique across schemes,
                // because the Total column name carries only the name and DataTable rejects a
                // duplicate column name, which ends the run in the error message.
                t.Columns.Add($"{s.AuthorityName} – Employee ({s.EmployeeRate:N2}%)", typeof(decimal));
                t.Columns.Add($"{s.AuthorityName} – Employer ({s.EmployerRate:N2}%)", typeof(decimal));
                t.Columns.Add($"{s.AuthorityName} – Total", typeof(decimal));
            }

            t.Columns.Add("Total Employee Deductions", typeof(decimal));
            t.Columns.Add("Total Employer Contributions", typeof(decimal));
            t.Columns.Add("Grand Total Liability", typeof(decimal));

            // Rows are sorted by employee name, and an entry without an Employee has a null key
            // and sorts first.
            foreach (var e in _payRepo.GetEntriesByPeriod(periodId)
                                       .OrderBy(x => x.Employee?.FullName))
            {
                var dr = t.NewRow();
                dr["Code"] = e.Employee?.EmployeeCode;
                dr["Employee"] = e.Employee?.FullName;
                dr["Department"] = e.Employee?.Department;
                dr["Gross Pay"] = e.GrossPay;

                decimal totalEmp = 0, totalEmr = 0;

                foreach (var s in schemes)
                {
                    // Each amount is gross times rate over 100, rounded to two places with
                    // Math.Round's default banker's rounding. For example, gross 1000 at 5% and
                    // 7.5% gives 50.00 and 75.00, total 125.00. The totals add the rounded
                    // amounts.
                    var empAmt = Math.Round(e.GrossPay * s.EmployeeRate / 100m, 2);
                    var emrAmt = Math.Round(e.GrossPay * s.EmployerRate / 100m, 2);

                    dr[$"{s.AuthorityName} – Employee ({s.EmployeeRate:N2}%)"] = empAmt;
                    dr[$"{s.AuthorityName} – Employer ({s.EmployerRate:N2}%)"] = emrAmt;
                    dr[$"{s.AuthorityName} – Total"] = empAmt + emrAmt;

                    totalEmp += empAmt;
                    totalEmr += emrAmt;
                }

                dr["Total Employee Deductions"] = totalEmp;
                dr["Total Employer Contributions"] = totalEmr;
                dr["Grand Total Liability"] = totalEmp + totalEmr;

                t.Rows.Add(dr);
            }

            return t;
        }
        private DataTable BuildComplianceTable(int periodId, StatutoryScheme? filterScheme)
        {
            var entries = _payRepo.GetEntriesByPeriod(periodId).OrderBy(e => e.Employee?.FullName).ToList();
            // A real scheme with Id above zero narrows the report to that scheme. The placeholder
            // or null uses every scheme from the repository.
            var schemes = (filterScheme?.Id > 0) ? new[] { filterScheme } : (IEnumerable<StatutoryScheme?>)_schemeRepo.GetAll(true);

            var t = Schema(
                ("Authority", typeof(string)),
                ("Code", typeof(string)),
                ("Employee", typeof(string)),
                ("Department", typeof(string)),
                ("Gross Pay", typeof(decimal)),
                ("Employee Rate (%)", typeof(decimal)),
                ("Employee Deduction", typeof(decimal)),
                ("Employer Rate (%)", typeof(decimal)),
                ("Employer Contribution", typeof(decimal)),
                ("Total Liability", typeof(decimal)));

            // Rows run scheme by scheme, each scheme repeating every entry, so two schemes and
            // three entries give six rows, which the summary counts as records.
            foreach (var s in schemes)
            {
                foreach (var e in entries)
                {
                    var empAmt = Math.Round(e.GrossPay * s.EmployeeRate / 100m, 2);
                    var emrAmt = Math.Round(e.GrossPay * s.EmployerRate / 100m, 2);
                    t.Rows.Add(
                        s.AuthorityName, e.Employee?.EmployeeCode, e.Employee?.FullName,
                        e.Employee?.Department, e.GrossPay,
                        s.EmployeeRate, empAmt, s.EmployerRate, emrAmt,
                        empAmt + emrAmt);
                }
            }
            return t;
        }

        private static string CalculateSummaryText(DataTable table, ReportType type)
        {
            // Guard: empty result
            if (table == null || table.Rows.Count == 0)
                return "No data returned.";

            int count = table.Rows.Count;

            // indices — -1 when the column is absent
            int iHrs = Idx(table, "Worked (h)");
            int iLate = Idx(table, "Late (min)");
            int iOT = Idx(table, "OT (h)");
            int iTLate = Idx(table, "Total Late (min)");
            int iTEarly = Idx(table, "Total Early (min)");
            int iTOT = Idx(table, "Total OT (h)");
            int iGross = Idx(table, "Gross Pay");
            int iNet = Idx(table, "Net Pay");
            int iTotalEmp = Idx(table, "Total Employee Deductions");
            int iTotalEmr = Idx(table, "Total Employer Contributions");
            int iGrand = Idx(table, "Grand Total Liability");
            int iEmpDed = Idx(table, "Employee Deduction");
            int iEmrCon = Idx(table, "Employer Contribution");
            int iLiab = Idx(table, "Total Liability");

            // Accumulators
            double hrs = 0, late = 0, otH = 0, tLate = 0, tEarly = 0, tOT = 0;
            decimal gross = 0, net = 0, tEmp = 0, tEmr = 0, tGrand = 0;

            foreach (DataRow dr in table.Rows)
            {
                // doubles
                if (iHrs >= 0 && dr[iHrs] != DBNull.Value) hrs += Convert.ToDouble(dr[iHrs]);
                if (iLate >= 0 && dr[iLate] != DBNull.Value) late += Convert.ToDouble(dr[iLate]);
                if (iOT >= 0 && dr[iOT] != DBNull.Value) otH += Convert.ToDouble(dr[iOT]);
                if (iTLate >= 0 && dr[iTLate] != DBNull.Value) tLate += Convert.ToDouble(dr[iTLate]);
                if (iTEarly >= 0 && dr[iTEarly] != DBNull.Value) tEarly += Convert.ToDouble(dr[iTEarly]);
                if (iTOT >= 0 && dr[iTOT] != DBNull.Value) tOT += Convert.ToDouble(dr[iTOT]);

                // decimals — salary and tax/compliance columns
                if (iGross >= 0 && dr[iGross] != DBNull.Value) gross += Convert.ToDecimal(dr[iGross]);
                if (iNet >= 0 && dr[iNet] != DBNull.Value) net += Convert.ToDecimal(dr[iNet]);
                if (iTotalEmp >= 0 && dr[iTotalEmp] != DBNull.Value) tEmp += Convert.ToDecimal(dr[iTotalEmp]);
                if (iTotalEmr >= 0 && dr[iTotalEmr] != DBNull.Value) tEmr += Convert.ToDecimal(dr[iTotalEmr]);
                if (iGrand >= 0 && dr[iGrand] != DBNull.Value) tGrand += Convert.ToDecimal(dr[iGrand]);

                // compliance — per-row deduction columns
                if (iEmpDed >= 0 && dr[iEmpDed] != DBNull.Value) tEmp += Convert.ToDecimal(dr[iEmpDed]);
                if (iEmrCon >= 0 && dr[iEmrCon] != DBNull.Value) tEmr += Convert.ToDecimal(dr[iEmrCon]);
                if (iLiab >= 0 && dr[iLiab] != DBNull.Value) tGrand += Convert.ToDecimal(dr[iLiab]);
            }

            // Only the sums that fit each type are shown. For example, an attendance table of 3
            // records with 8, 7.5 and 6 worked hours reads "3 records | Worked: 21.5 h" followed
            // by the late and overtime totals.
            return type switch
            {
                ReportType.Attendance =>
                    $"{count} records  |  Worked: {hrs:F1} h  |  Late: {late:F0} min  |  OT: {otH:F1} h | Grace period excluded.",
                ReportType.LateSummary =>
                    $"{count} employees  |  Total Late: {tLate:F0} min  |  Total Early Leave: {tEarly:F0} min | Grace period excluded.",
                ReportType.Overtime =>
                    $"{count} employees  |  Total OT: {tOT:F1} h",
                ReportType.Salary =>
                    $"{count} employees  |  Gross: {gross:N2}  |  Net: {net:N2}",
                ReportType.PayrollTax =>
                    $"{count} employees  |  Gross: {gross:N2}  |  " +
                    $"Employee Deductions: {tEmp:N2}  |  " +
                    $"Employer Contributions: {tEmr:N2}  |  Grand Total: {tGrand:N2}",
                ReportType.StatutoryCompliance =>
                    $"{count} records  |  Employee Deductions: {tEmp:N2}  |  " +
                    $"Employer Contributions: {tEmr:N2}  |  Grand Total: {tGrand:N2}",
                _ => $"{count} records"
            };
        }

        private void ExportPdf()
        {
            // Tax report use its own generator
            if (ReportType == ReportType.PayrollTax || ReportType == ReportType.StatutoryCompliance)
            {
                // Tax and compliance PDFs come from TaxReportGenerator, which reads the period's
                // entries again instead of writing _lastTable.
                ExportTaxPdf();
                return;
            }

            var dlg = new Microsoft.Win32.SaveFileDialog
            {
                Filter = "PDF|*.pdf",
                FileName = $"{ReportType}_{DateTime.Today:yyyyMMdd}.pdf",
            };
            // Cancelling the dialog writes nothing and keeps the command usable for another try.
            if (dlg.ShowDialog() != true) return;
            try
            {
                // Use the DataTable generator not the incomplete ReportRow hack
                PdfReportGenerator.ExportDataTable(_lastTable!, ReportType.ToString(),
                    dlg.FileName, FilterFrom, FilterTo, AppSession.Settings?.CompanyName ?? "");
                Open(dlg.FileName);
            }
            catch (Exception ex) { ShowError(ex); }
        }

        private static List<ReportRow> ConvertToReportRows(DataTable table)
        {
            var rows = new List<ReportRow>();
            if (table == null || table.Rows.Count == 0) return rows;

            // Helper: get string from any column
            string S(DataRow dr, string col) =>
                table.Columns.Contains(col) && dr[col] != DBNull.Value
                    ? dr[col]?.ToString() ?? "" : "";

            decimal D(DataRow dr, string col) =>
                table.Columns.Contains(col) && dr[col] != DBNull.Value
                    ? Convert.ToDecimal(dr[col]) : 0;

            double F(DataRow dr, string col) =>
                table.Columns.Contains(col) && dr[col] != DBNull.Value
                    ? Convert.ToDouble(dr[col]) : 0;

            int I(DataRow dr, string col) =>
                table.Columns.Contains(col) && dr[col] != DBNull.Value
                    ? Convert.ToInt32(dr[col]) : 0;

            DateTime DT(DataRow dr, string col) =>
                table.Columns.Contains(col) && dr[col] != DBNull.Value
                    ? Convert.ToDateTime(dr[col]) : default;

            foreach (DataRow dr in table.Rows)
            {
                rows.Add(new ReportRow
                {
                    EmployeeCode = S(dr, "Code"),
                    EmployeeName = S(dr, "Employee"),
                    Department = S(dr, "Department"),
                    // Attendance
                    DaysPresent = I(dr, "Days Present"),
                    DaysAbsent = I(dr, "Days Absent"),
                    WorkedHours = F(dr, "Worked (h)"),
                    LateMinutes = F(dr, "Late (min)"),
                    EarlyLeave = F(dr, "Early Leave (min)"),
                    OTHours = F(dr, "OT (h)"),
                    // Late summary columns
                    DaysLate = I(dr, "Total Late (min)"),
                    DaysEarlyLeave = I(dr, "Total Early (min)"),
                    DaysOT = I(dr, "OT Days"),
                    // Salary
                    BasePay = D(dr, "Base Pay"),
                    OvertimePay = D(dr, "OT Pay"),
                    Deductions = D(dr, "Deductions"),
                    GrossPay = D(dr, "Gross Pay"),
                    NetPay = D(dr, "Net Pay"),
                    // Raw attendance fields
                    Date = DT(dr, "Date"),
                    ClockIn = S(dr, "Clock In"),
                    ClockOut = S(dr, "Clock Out"),
                    Status = S(dr, "Status"),
                });
            }
            return rows;
        }

        private void ExportTaxPdf()
        {
            // Returns without a message when no period is selected, since both the file name and
            // the data come from the period.
            if (FilterPeriod == null) return;

            var dlg = new Microsoft.Win32.SaveFileDialog
            {
                Filter = "PDF|*.pdf",
                FileName = $"{ReportType}_{FilterPeriod.Name}_{DateTime.Today:yyyyMMdd}.pdf"
                           .Replace(" ", "_").Replace("/", "-"),
            };
            if (dlg.ShowDialog() != true) return;

            try
            {
                var entries = _payRepo.GetEntriesByPeriod(FilterPeriod.Id);
                var schemes = _schemeRepo.GetAll(true);

                TaxReportGenerator.Generate(
                    dlg.FileName, entries, schemes, FilterPeriod,
                    AppSession.Settings?.CompanyName ?? "My Company",
                    ReportType == ReportType.StatutoryCompliance && FilterScheme?.Id > 0
                        ? FilterScheme : null);

                Open(dlg.FileName);
            }
            catch (Exception ex) { ShowError(ex); }
        }

        private void ExportExcel()
        {
            var dlg = new Microsoft.Win32.SaveFileDialog
            {
                Filter = "Excel|*.xlsx",
                FileName = $"{ReportType}_{DateTime.Today:yyyyMMdd}.xlsx",
            };
            if (dlg.ShowDialog() != true) return;
            try
            {
                ExcelReportGenerator.ExportDataTable(_lastTable!, ReportType.ToString(),
                    dlg.FileName, FilterFrom, FilterTo, AppSession.Settings?.CompanyName ?? "");
                // Unlike the PDF exports, Excel export only confirms the save and does not offer
                // to open the file.
                HandyControl.Controls.MessageBox.Show("Excel exported.",
                    "Done", MessageBoxButton.OK, MessageBoxImage.Information);
            }
            catch (Exception ex) { ShowError(ex); }
        }

        private static void Open(string path)
        {
            // UseShellExecute opens the path in whatever program the system links to its file
            // type, and only after the user answers Yes.
            if (HandyControl.Controls.MessageBox.Show("File saved.\n\nOpen it now?",
                "Done", MessageBoxButton.YesNo, MessageBoxImage.Information)
                == MessageBoxResult.Yes)
                Process.Start(new ProcessStartInfo(path) { UseShellExecute = true });
        }

        private static void ShowError(Exception ex) =>
            HandyControl.Controls.MessageBox.Show("Export failed:\n" + ex.Message,
                "Error", MessageBoxButton.OK, MessageBoxImage.Error);
        /// <summary>
        /// Returns -1 for a missing column, which CalculateSummaryText uses to skip that sum.
        /// </summary>
        private static int Idx(DataTable dt, string col) =>
    dt.Columns.Contains(col) ? dt.Columns.IndexOf(col) : -1;
        /// <summary>
        /// Columns are added in argument order, which the positional Rows.Add calls in the builders
        /// depend on.
        /// </summary>
        private static DataTable Schema(params (string name, Type type)[] cols)
        {
            var t = new DataTable();
            foreach (var (name, type) in cols) t.Columns.Add(name, type);
            return t;
        }
    }
}
