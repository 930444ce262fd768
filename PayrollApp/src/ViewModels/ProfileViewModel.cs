/*
 * Shows the signed-in user's own profile. It fetches that user's employee record, turns its fields
 * into display strings with a dash for missing values, and sums the user's allowance and deduction
 * compensations. It also offers a salary certificate PDF download. Load runs on each activation
 * and fills the bound fields. DownloadSalaryCert reuses the employee and compensation list cached
 * by that load, so the command stays disabled until a load finds the employee.
 */
using Microsoft.Win32;
using PayrollApp.Data;
using PayrollApp.Helpers;
using PayrollApp.Logic;
using PayrollApp.Models;
using PayrollApp.Reports;
using System;
using System.Diagnostics;
using System.Collections.Generic;
using System.Linq;
using System.Windows;

namespace PayrollApp.ViewModels
{
    public class ProfileViewModel : BaseViewModel, IActivatable
    {
        private readonly EmployeeRepository _empRepo;
        private readonly CompensationRepository _compRepo;
        private readonly SalaryCertificateRepository _certRepo;
        private Employee _employee;
        /// <summary>
        /// Load fills these two fields and DownloadSalaryCert reads them. If Load returns early
        /// they keep whatever they held before, except that a failed employee lookup sets _employee
        /// to null.
        /// </summary>
        private List<EmployeeCompensation> _compensations;

        // ── Personal Info ─────────────────────────────────────────────
        private string _employeeCode;
        public string EmployeeCode { get => _employeeCode; set => SetField(ref _employeeCode, value); }

        private string _fullName;
        public string FullName { get => _fullName; set => SetField(ref _fullName, value); }

        private string _department;
        public string Department { get => _department; set => SetField(ref _department, value); }

        private string _position;
        public string Position { get => _position; set => SetField(ref _position, value); }

        private string _phone;
        public string Phone { get => _phone; set => SetField(ref _phone, value); }

        private string _email;
        public string Email { get => _email; set => SetField(ref _email, value); }

        // ── Account ───────────────────────────────────────────────────
        private string _username;
        public string Username { get => _username; set => SetField(ref _username, value); }

        private string _roleLabel;
        public string RoleLabel { get => _roleLabel; set => SetField(ref _roleLabel, value); }

        // ── Work Setup ────────────────────────────────────────────────
        private string _payTypeLabel;
        public string PayTypeLabel { get => _payTypeLabel; set => SetField(ref _payTypeLabel, value); }

        private string _scheduleName;
        public string ScheduleName { get => _scheduleName; set => SetField(ref _scheduleName, value); }

        private decimal _monthlySalary;
        public decimal MonthlySalary { get => _monthlySalary; set => SetField(ref _monthlySalary, value); }

        private decimal _hourlyRate;
        public decimal HourlyRate { get => _hourlyRate; set => SetField(ref _hourlyRate, value); }

        private decimal _overtimeMult;
        public decimal OvertimeMult { get => _overtimeMult; set => SetField(ref _overtimeMult, value); }

        private int _gracePeriod;
        public int GracePeriod { get => _gracePeriod; set => SetField(ref _gracePeriod, value); }

        private DateTime _hireDate;
        public DateTime HireDate { get => _hireDate; set => SetField(ref _hireDate, value); }

        private bool _isActive;
        public bool IsActive { get => _isActive; set => SetField(ref _isActive, value); }

        // ── Compensations ─────────────────────────────────────────────
        private decimal _totalAllowances;
        public decimal TotalAllowances { get => _totalAllowances; set => SetField(ref _totalAllowances, value); }

        private decimal _totalDeductions;
        public decimal TotalDeductions { get => _totalDeductions; set => SetField(ref _totalDeductions, value); }

        // ── Computed labels ───────────────────────────────────────────
        public string ActiveLabel => IsActive ? "Active" : "Inactive";
        /// <summary>
        /// DateTime.MinValue, the value of an unset date, is shown as a dash.
        /// </summary>
        public string HireDateLabel => HireDate == DateTime.MinValue ? "—" : HireDate.ToString("dd MMMM yyyy");
        /// <summary>
        /// This compares the display label, so it depends on the exact text Load writes into
        /// PayTypeLabel.
        /// </summary>
        public bool IsMonthly => PayTypeLabel == "Monthly";

        public RelayCommand DownloadSalaryCertCommand { get; }

        public ProfileViewModel(
            EmployeeRepository empRepo,
            CompensationRepository compRepo,
            SalaryCertificateRepository certRepo)
        {
            _empRepo = empRepo;
            _compRepo = compRepo;
            _certRepo = certRepo;

            // The command is enabled only once Load has found the employee record.
            DownloadSalaryCertCommand = new RelayCommand(
                DownloadSalaryCert,
                () => _employee != null);
        }

        public void OnActivated() => Load();

        // ── Load from the currently logged-in user ────────────────────
        // We re-fetch from DB to always get the freshest data.

        private void Load()
        {
            // The session user's Id is passed unchanged to the employee lookup.
            var sessionUser = AppSession.CurrentUser;
            if (sessionUser == null) return;

            // When nothing is found, _employee becomes null, which disables the download command,
            // while the displayed fields keep their earlier values.
            _employee = _empRepo.GetById(sessionUser.Id);
            if (_employee == null) return;

            var e = _employee;

            // Code, name and username fall back to a dash only when null. Department, position,
            // phone and email also fall back when blank or whitespace.
            EmployeeCode = e.EmployeeCode ?? "—";
            FullName = e.FullName ?? "—";
            Department = string.IsNullOrWhiteSpace(e.Department) ? "—" : e.Department;
            Position = string.IsNullOrWhiteSpace(e.Position) ? "—" : e.Position;
            Phone = string.IsNullOrWhiteSpace(e.Phone) ? "—" : e.Phone;
            Email = string.IsNullOrWhiteSpace(e.Email) ? "—" : e.Email;
            Username = e.Username ?? "—";
            // Any role other than Admin or Timekeeper is labelled Employee, and any pay type other
            // than Monthly is labelled Hourly.
            RoleLabel = e.Role == UserRole.Admin ? "Administrator"
                             : e.Role == UserRole.Timekeeper ? "Timekeeper"
                             : "Employee";
            PayTypeLabel = e.PayType == PayType.Monthly ? "Monthly" : "Hourly";
            // A null work schedule is shown as "(Default)".
            ScheduleName = e.WorkSchedule?.Name ?? "(Default)";
            MonthlySalary = e.MonthlySalary;
            HourlyRate = e.HourlyRate;
            OvertimeMult = e.OvertimeMultiplier;
            GracePeriod = e.GracePeriodMinutes;
            HireDate = e.HireDate;
            IsActive = e.IsActive;

            OnPropertyChanged(nameof(ActiveLabel));
            OnPropertyChanged(nameof(HireDateLabel));
            OnPropertyChanged(nameof(IsMonthly));

            // The list is kept for the certificate. Example: allowances of 500 and 300 and one
            // deduction of 200 give TotalAllowances 800 and TotalDeductions 200. Compensations of
            // any other type count in neither total.
            _compensations = _compRepo.GetByEmployee(e.Id);
            TotalAllowances = _compensations.Where(c => c.Type == CompensationType.Allowance).Sum(c => c.Amount);
            TotalDeductions = _compensations.Where(c => c.Type == CompensationType.Deduction).Sum(c => c.Amount);
        }

        private void DownloadSalaryCert()
        {
            if (_employee == null) return;

            // The suggested name joins the full name, with spaces as underscores or "Employee"
            // when null, and today's date as yyyyMMdd.
            var saveDialog = new SaveFileDialog
            {
                Title = "Save Salary Certificate",
                Filter = "PDF File|*.pdf",
                FileName = $"SalaryCertificate_{_employee.FullName?.Replace(" ", "_") ?? "Employee"}_{DateTime.Today:yyyyMMdd}.pdf"
            };

            // Both false (cancel) and a null result end the method without writing anything.
            if (saveDialog.ShowDialog() != true) return;

            try
            {
                // Certificate settings are loaded at download time. The company name falls back to
                // "My Company" when settings or the name are null, and a null compensation list is
                // passed as an empty one.
                var cert = _certRepo.Load();
                var companyName = AppSession.Settings?.CompanyName ?? "My Company";
                SalaryCertificateGenerator.Generate(saveDialog.FileName, _employee, cert, _compensations ?? new(), companyName);

                var result = HandyControl.Controls.MessageBox.Show(
                    $"Salary certificate saved.\n\nOpen it now?",
                    "Downloaded", MessageBoxButton.YesNo, MessageBoxImage.Information);

                if (result == MessageBoxResult.Yes)
                    Process.Start(new ProcessStartInfo(saveDialog.FileName) { UseShellExecute = true });
            }
            catch (Exception ex)
            {
                // Any exception from loading, generating or opening the file is shown in this
                // error box instead of propagating.
                HandyControl.Controls.MessageBox.Show($"Failed to generate certificate:\n\n{ex.Message}",
                    "Error", MessageBoxButton.OK, MessageBoxImage.Error);
            }
        }
    }
}
