/*
 * Backs the employee page: a searchable list of employees and an edit form whose fields mirror one
 * Employee. OnActivated reloads employees and work schedules from the repositories. Typing in
 * SearchText rebuilds FilteredEmployees, and choosing Selected copies that employee into the form.
 * Saving validates the form, writes it onto the selected employee or a new one, inserts or updates
 * it, then copies the leave entitlements into this year's leave balance. Commands gated by admin
 * rights and by a selection deactivate employees and open the termination, salary certificate and
 * compensation dialogs.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Linq;
using System.Text;
using System.ComponentModel;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;
using HandyControl.Controls;
using HandyControl.Tools;
using PayrollApp.Models;
using PayrollApp.Data;
using PayrollApp.Helpers;

namespace PayrollApp.ViewModels
{
    // ══════════════════════════════════════════════════════════════════════════
    //  EMPLOYEE VIEW MODEL
    // ══════════════════════════════════════════════════════════════════════════
    public class EmployeeViewModel : BaseViewModel, IActivatable
    {
        private readonly EmployeeRepository _empRepo;
        private readonly ScheduleRepository _schedRepo;

        /// <summary>
        /// Employees holds everything loaded from the repository. FilteredEmployees is the subset
        /// matching SearchText and is rebuilt from Employees by ApplyFilter after every change to
        /// either.
        /// </summary>
        public ObservableCollection<Employee>     Employees         { get; } = new();
        public ObservableCollection<WorkSchedule> Schedules         { get; } = new();
        public ObservableCollection<Employee>     FilteredEmployees { get; } = new();

        /// <summary>
        /// Written directly by NewEmployee and DeleteEmployee so the Selected setter, and with it
        /// LoadFormFromSelected, is skipped; those methods raise the change themselves.
        /// </summary>
        private Employee?     _selected;
        private string?        _searchText;
        /// <summary>
        /// Form fields bound to the page; they hold the edited values until SaveEmployee copies
        /// them onto an Employee.
        /// </summary>
        private string?        _code, _fullName, _nationalId, _nationality, _dept, _pos,
                               _phone, _email, _username, _password;
        private PayType        _payType      = PayType.Monthly;
        private decimal        _hourlyRate, _monthlySalary;
        /// <summary>
        /// These starting values match the ones ClearForm restores: overtime 1.5, annual leave 21,
        /// sick leave 14, grace 5 minutes.
        /// </summary>
        private decimal        _overtimeMult  = 1.5m;
        private decimal        _annualLeaveEntitlement = 21m;
        private decimal        _sickLeaveEntitlement   = 14m;
        private int            _gracePeriod   = 5;
        private WorkSchedule?  _selectedSchedule;
        private UserRole       _role          = UserRole.Employee;
        private DateTime       _hireDate      = DateTime.Today;
        private bool           _isActive      = true;
        private bool           _isEditing;
        private decimal        _totalAllowances;
        private decimal        _totalDeductions;

        public Employee? Selected
        {
            get => _selected;
            // Choosing an employee immediately overwrites every form field with that employee's
            // stored values and, for a non-null choice, turns editing on.
            set { SetField(ref _selected, value); LoadFormFromSelected(); }
        }
        /// <summary>
        /// The filter is rebuilt on each change, so every keystroke re-filters the whole list.
        /// </summary>
        public string? SearchText { get => _searchText; set { SetField(ref _searchText, value); ApplyFilter(); } }
        public string? Code      { get => _code;      set => SetField(ref _code, value); }
        public string? FullName  { get => _fullName;  set => SetField(ref _fullName, value); }
        public string? NationalId{ get => _nationalId;set => SetField(ref _nationalId, value); }
        public string? Nationality{get => _nationality;set => SetField(ref _nationality, value); }
        public string? Department{ get => _dept;      set => SetField(ref _dept, value); }
        public string? Position  { get => _pos;       set => SetField(ref _pos, value); }
        public string? Phone     { get => _phone;     set => SetField(ref _phone, value); }
        public string? Email     { get => _email;     set => SetField(ref _email, value); }
        public string? Username  { get => _username;  set => SetField(ref _username, value); }
        public string? Password  { get => _password;  set => SetField(ref _password, value); }
        public PayType PayType   { get => _payType;   set => SetField(ref _payType, value); }
        public decimal HourlyRate   { get => _hourlyRate;   set => SetField(ref _hourlyRate, value); }
        public decimal MonthlySalary{ get => _monthlySalary;set => SetField(ref _monthlySalary, value); }
        public decimal OvertimeMult { get => _overtimeMult; set => SetField(ref _overtimeMult, value); }
        public decimal AnnualLeaveEntitlement { get => _annualLeaveEntitlement; set => SetField(ref _annualLeaveEntitlement, value); }
        public decimal SickLeaveEntitlement { get => _sickLeaveEntitlement; set => SetField(ref _sickLeaveEntitlement, value); }
        public int     GracePeriod   { get => _gracePeriod;   set => SetField(ref _gracePeriod, value); }
        public WorkSchedule? SelectedSchedule { get => _selectedSchedule; set => SetField(ref _selectedSchedule, value); }
        public UserRole Role     { get => _role;  set => SetField(ref _role, value); }
        public DateTime HireDate { get => _hireDate; set => SetField(ref _hireDate, value); }
        public bool IsActive  { get => _isActive;  set => SetField(ref _isActive, value); }
        public bool IsEditing { get => _isEditing; set => SetField(ref _isEditing, value); }
        public decimal TotalAllowances { get => _totalAllowances; set => SetField(ref _totalAllowances, value); }
        public decimal TotalDeductions { get => _totalDeductions; set => SetField(ref _totalDeductions, value); }

        public RelayCommand NewCommand    { get; }
        public RelayCommand SaveCommand   { get; }
        public RelayCommand DeleteCommand { get; }
        public RelayCommand CancelCommand { get; }
        public RelayCommand OpenCompensationsCommand { get; }
        public RelayCommand OpenSalaryCertCommand    { get; }
        public RelayCommand TerminateCommand        { get; }

        private readonly CompensationRepository _compRepo = new();
        private readonly SalaryCertificateRepository _certRepo = new();
        private readonly EosbRepository _eosbRepo   = new();
        private readonly LeaveRepository _leaveRepo = new();

        public EmployeeViewModel(EmployeeRepository empRepo, ScheduleRepository schedRepo)
        {
            _empRepo   = empRepo;
            _schedRepo = schedRepo;
            NewCommand    = new RelayCommand(NewEmployee,   () => AppSession.IsAdmin);
            // Save is available only to admins and only while the form is in editing mode.
            SaveCommand   = new RelayCommand(SaveEmployee,  () => AppSession.IsAdmin && IsEditing);
            DeleteCommand = new RelayCommand(DeleteEmployee,() => AppSession.IsAdmin && Selected != null);
            CancelCommand = new RelayCommand(Cancel);
            OpenCompensationsCommand = new RelayCommand(OpenCompensations,
                () => AppSession.IsAdmin && Selected != null);
            // Not gated by admin rights: any signed-in user with a selection can open the
            // certificate dialog.
            OpenSalaryCertCommand = new RelayCommand(OpenSalaryCert,
                () => Selected != null);   // employee CAN request their own cert
            TerminateCommand = new RelayCommand(OpenTermination,
                () => AppSession.IsAdmin && Selected != null);
        }

        /// <summary>
        /// Each activation reloads from the repositories, replacing the list contents with fresh
        /// objects.
        /// </summary>
        public void OnActivated() => LoadData();

        private void LoadData()
        {
            Employees.Clear();
            foreach (var e in _empRepo.GetAll(true)) Employees.Add(e);
            Schedules.Clear();
            // Add blank "None" entry at top
            Schedules.Add(new WorkSchedule { Id = 0, Name = "(None – use default)" });
            foreach (var s in _schedRepo.GetAll()) Schedules.Add(s);
            ApplyFilter();
        }

        private void ApplyFilter()
        {
            FilteredEmployees.Clear();
            // An empty or blank search shows every loaded employee; otherwise the search text is
            // trimmed before matching.
            var search = (SearchText ?? "").Trim().ToLowerInvariant();
            var src = string.IsNullOrEmpty(search)
                ? Employees
                : Employees.Where(e =>
                    ContainsCI(e.FullName, search) ||
                    ContainsCI(e.EmployeeCode, search) ||
                    ContainsCI(e.Department, search) ||
                    ContainsCI(e.Position, search));
            foreach (var e in src) FilteredEmployees.Add(e);
        }

        /// <summary>
        /// A null or empty field never matches; otherwise the match is a case-insensitive substring
        /// test, so "eng" finds "Engineering".
        /// </summary>
        private static bool ContainsCI(string? source, string search)
            => !string.IsNullOrEmpty(source) &&
               source.IndexOf(search, StringComparison.OrdinalIgnoreCase) >= 0;

        /// <summary>
        /// Bypassing the setter keeps LoadFormFromSelected from running; ClearForm then sets
        /// defaults and editing is turned on so Save becomes available.
        /// </summary>
        private void NewEmployee() { _selected = null; OnPropertyChanged(nameof(Selected)); ClearForm(); IsEditing = true; }

        private void SaveEmployee()
        {
            if (string.IsNullOrWhiteSpace(Code) || string.IsNullOrWhiteSpace(FullName))
            { global::HandyControl.Controls.MessageBox.Show("Employee Code and Full Name are required.", "Validation", MessageBoxButton.OK, MessageBoxImage.Warning); return; }

            // Checked before the form is copied onto the selected employee, so a refused code
            // leaves the listed employee as it was.
            if (_empRepo.EmployeeCodeExists(Code!.Trim(), _selected?.Id ?? 0))
            { global::HandyControl.Controls.MessageBox.Show("Employee Code already in use.", "Duplicate", MessageBoxButton.OK, MessageBoxImage.Warning); return; }

            // An existing employee is edited in place, so the object already in Employees carries
            // the new values; the Id == 0 test below decides between insert and update.
            var e = _selected ?? new Employee();
            e.EmployeeCode           = Code!.Trim();
            e.FullName               = FullName!.Trim();
            e.NationalId             = NationalId?.Trim();
            e.Nationality            = Nationality?.Trim();
            e.Department             = Department?.Trim();
            e.Position               = Position?.Trim();
            e.Phone                  = Phone?.Trim();
            e.Email                  = Email?.Trim();
            e.PayType                = PayType;
            e.HourlyRate             = HourlyRate;
            e.MonthlySalary          = MonthlySalary;
            e.OvertimeMultiplier     = OvertimeMult;
            e.AnnualLeaveEntitlement = AnnualLeaveEntitlement;
            e.SickLeaveEntitlement   = SickLeaveEntitlement;
            // Both the placeholder (Id 0) and no choice store null, meaning "use the default
            // schedule".
            e.WorkScheduleId         = SelectedSchedule?.Id > 0 ? SelectedSchedule!.Id : (int?)null;
            e.GracePeriodMinutes     = GracePeriod;
            e.Role                   = Role;
            e.HireDate               = HireDate;
            e.IsActive               = IsActive;
            e.Username               = Username?.Trim();
            // A blank password field keeps the stored hash, so editing other fields never clears a
            // password.
            if (!string.IsNullOrWhiteSpace(Password)) e.PasswordHash = HashPassword(Password);

            if (e.Id == 0)
            {
                e.Id = _empRepo.Insert(e);
                Employees.Add(e);
            }
            else
            {
                _empRepo.Update(e);
                // Assigning at the found index raises a collection change, so the list shows the
                // edited values.
                int idx = Employees.IndexOf(_selected!);
                if (idx >= 0) Employees[idx] = e;
            }
            // Setting Selected runs LoadFormFromSelected, which turns editing on, so IsEditing is
            // turned off only after it.
            ApplyFilter(); Selected = e; IsEditing = false;

            // Sync leave balance entitlements
            var bal = _leaveRepo.GetBalance(e.Id, DateTime.Today.Year);
            if (bal != null)
            {
                bal.AnnualEntitlement = e.AnnualLeaveEntitlement;
                bal.SickEntitlement   = e.SickLeaveEntitlement;
                _leaveRepo.UpdateBalance(bal);
            }

            global::HandyControl.Controls.MessageBox.Show("Employee saved successfully.", "Saved", MessageBoxButton.OK, MessageBoxImage.Information);
        }

        private void DeleteEmployee()
        {
            if (_selected == null) return;
            // Anything other than Yes leaves the employee untouched.
            if (global::HandyControl.Controls.MessageBox.Show($"Deactivate {_selected.FullName}?\n\nThe employee will be hidden from active lists but their records are preserved.", "Confirm Deactivation", MessageBoxButton.YesNo, MessageBoxImage.Question) != MessageBoxResult.Yes) return;
            _empRepo.Delete(_selected.Id);
            // The in-memory copy is marked inactive too, so the list reflects the change without a
            // reload.
            _selected.IsActive = false;
            ApplyFilter();
            // The selection is cleared without running LoadFormFromSelected; the form is then
            // reset explicitly.
            _selected = null; OnPropertyChanged(nameof(Selected));
            ClearForm(); IsEditing = false;
        }

        /// <summary>
        /// The form reverts to the selected employee's stored values; with no selection the form is
        /// cleared.
        /// </summary>
        private void Cancel() { IsEditing = false; LoadFormFromSelected(); }

        private void OpenTermination()
        {
            if (_selected == null) return;
            // The employee is re-read so the dialog works on stored values; the in-memory one is
            // used if the read returns null.
            var fresh = _empRepo.GetById(_selected.Id) ?? _selected;
            var dlg = new Views.TerminationDialog(fresh, _empRepo, _eosbRepo, _compRepo, _leaveRepo, AppSession.Settings?.CompanyName ?? "My Company")
                { Owner = System.Windows.Application.Current.MainWindow };
            dlg.ShowDialog();
            LoadData();   // employee may now be deactivated
        }

        private void OpenSalaryCert()
        {
            if (_selected == null) return;
            var dlg = new Views.SalaryCertificateDialog(_selected, _certRepo, _compRepo,
                AppSession.Settings?.CompanyName ?? "My Company")
            { Owner = Application.Current.MainWindow };
            dlg.ShowDialog();
        }

        private void OpenCompensations()
        {
            if (_selected == null) return;
            var dlg = new Views.CompensationsDialog(_selected, _compRepo)
            { Owner = Application.Current.MainWindow };
            dlg.ShowDialog();
            // Compensations may have changed in the dialog, so the totals shown on the form are
            // re-read.
            RefreshCompensationTotals(_selected.Id);
        }

        private void RefreshCompensationTotals(int employeeId)
        {
            TotalAllowances = _compRepo.GetTotalAllowances(employeeId);
            TotalDeductions = _compRepo.GetTotalDeductions(employeeId);
        }

        private void LoadFormFromSelected()
        {
            // With no selection the form is reset and editing is turned off.
            if (_selected == null) { IsEditing = false; ClearForm(); return; }
            Code              = _selected.EmployeeCode;
            FullName          = _selected.FullName;
            NationalId        = _selected.NationalId;
            Nationality       = _selected.Nationality;
            Department        = _selected.Department;
            Position          = _selected.Position;
            Phone             = _selected.Phone;
            Email             = _selected.Email;
            Username          = _selected.Username;
            // The stored hash is never put into the form; leaving this blank on save keeps the
            // existing password.
            Password          = string.Empty;
            PayType           = _selected.PayType;
            HourlyRate        = _selected.HourlyRate;
            MonthlySalary     = _selected.MonthlySalary;
            OvertimeMult      = _selected.OvertimeMultiplier;
            AnnualLeaveEntitlement = _selected.AnnualLeaveEntitlement;
            SickLeaveEntitlement   = _selected.SickLeaveEntitlement;
            GracePeriod       = _selected.GracePeriodMinutes;
            Role              = _selected.Role;
            HireDate          = _selected.HireDate;
            IsActive          = _selected.IsActive;
            // A null WorkScheduleId matches no entry, so the form falls back to the first entry,
            // which after LoadData is the "(None – use default)" placeholder.
            SelectedSchedule  = Schedules.FirstOrDefault(s => s.Id == _selected.WorkScheduleId) ?? Schedules.FirstOrDefault();
            RefreshCompensationTotals(_selected.Id);
            // Any selected employee is immediately editable, which enables Save for admins.
            IsEditing         = true;
        }

        private void ClearForm()
        {
            Code = FullName = NationalId = Nationality = Department = Position =
            Phone = Email = Username = Password = "";
            PayType       = PayType.Monthly;
            HourlyRate    = MonthlySalary = 0m; OvertimeMult = 1.5m;
            AnnualLeaveEntitlement = 21m;       SickLeaveEntitlement = 14m;
            // The grace period comes from the application settings, or 5 minutes if no settings
            // are loaded.
            GracePeriod   = AppSession.Settings?.DefaultGracePeriodMinutes ?? 5;
            Role          = UserRole.Employee;  HireDate = DateTime.Today;  IsActive = true;
            TotalAllowances = TotalDeductions = 0m;
            // A new employee starts on the schedule marked default, else on the first entry (the
            // placeholder).
            SelectedSchedule = Schedules.FirstOrDefault(s => s.IsDefault) ?? Schedules.FirstOrDefault();
        }

        // Salted as at sign-in, so LoginViewModel.VerifyPassword accepts it.
        private static string HashPassword(string pwd) => LoginViewModel.HashPassword(pwd);
    }
}
