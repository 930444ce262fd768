/*
 * Drives the leave screen: it loads an employee's leave records and yearly balances, filters them
 * by tab, and runs submit, approve, reject and cancel. Selecting an employee, or activating the
 * page through OnActivated and Refresh, feeds LoadForEmployee, which refills LeaveRecords,
 * FilteredLeaveRecords, Balances and the summary figures. The form properties recount working days
 * on every change from the employee's resolved schedule. SubmitLeave checks the dates, the
 * working-day count, overlap and annual balance, in that order, before inserting a pending
 * request. Every action that writes data ends in RefreshKeepEmployee, which reloads the lists
 * while keeping the affected employee selected.
 */
using PayrollApp.Data;
using PayrollApp.Helpers;
using PayrollApp.Logic;
using PayrollApp.Models;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;

namespace PayrollApp.ViewModels
{
    /// <summary>
    /// Implementing IActivatable means MainViewModel.NavigateTo calls OnActivated on every visit,
    /// so the page reloads each time it is shown.
    /// </summary>
    public class LeaveViewModel : BaseViewModel, IActivatable
    {
        private readonly LeaveRepository    _leaveRepo;
        private readonly EmployeeRepository _empRepo;
        private readonly ScheduleRepository _schedRepo;
        /// <summary>
        /// Turns an employee into a schedule whose IsWorkDay decides which calendar days count
        /// toward a request.
        /// </summary>
        private readonly ScheduleResolver   _resolver;

        // ── Selected state ────────────────────────────────────────
        private Employee       _selectedEmployee;
        private EmployeeLeave  _selectedLeave;

        public Employee SelectedEmployee
        {
            get => _selectedEmployee;
            // Any non-null assignment reloads records and balances, even if the same employee is
            // assigned again. Null leaves the previous lists in place.
            set { SetField(ref _selectedEmployee, value);
                  if (value != null) LoadForEmployee(value.Id); }
        }
        public EmployeeLeave SelectedLeave
        {
            get => _selectedLeave;
            // The three Can flags are computed from the selection and raise no notification of
            // their own, so they are announced here. The commands use them as their can-execute
            // checks.
            set { SetField(ref _selectedLeave, value);
                  OnPropertyChanged(nameof(CanApprove));
                  OnPropertyChanged(nameof(CanReject));
                  OnPropertyChanged(nameof(CanCancel)); }
        }

        /// <summary>
        /// Only an admin can approve or reject, and only while the request is pending.
        /// </summary>
        public bool CanApprove => AppSession.IsAdmin && SelectedLeave?.Status == LeaveStatus.Pending;
        public bool CanReject  => AppSession.IsAdmin && SelectedLeave?.Status == LeaveStatus.Pending;
        /// <summary>
        /// Pending and approved requests can be cancelled, but rejected or already cancelled ones
        /// cannot. A non-admin may cancel only a request whose EmployeeId matches the logged-in
        /// user.
        /// </summary>
        public bool CanCancel  => SelectedLeave != null
                                  && SelectedLeave.Status != LeaveStatus.Cancelled
                                  && SelectedLeave.Status != LeaveStatus.Rejected
                                  && (AppSession.IsAdmin || SelectedLeave.EmployeeId == AppSession.CurrentUser?.Id);

        public System.Windows.Visibility IsAdminVisible =>
            AppSession.IsAdmin ? System.Windows.Visibility.Visible : System.Windows.Visibility.Collapsed;

        /// <summary>
        /// Holds the part of LeaveRecords that matches the current tab. Only ApplyLeaveFilter
        /// changes it.
        /// </summary>
        public System.Collections.ObjectModel.ObservableCollection<EmployeeLeave> FilteredLeaveRecords { get; } 
            = new System.Collections.ObjectModel.ObservableCollection<EmployeeLeave>();

        // ── Form ──────────────────────────────────────────────────
        private LeaveType _newType = LeaveType.Annual;
        private System.DateTime _newStart = System.DateTime.Today;
        private System.DateTime _newEnd = System.DateTime.Today;
        private string  _newReason;
        private bool    _showForm;
        private int     _calculatedDays;

        public LeaveType NewType
        {
            get => _newType;
            // Changing the type also refreshes the label and the day count, so the form shows
            // SubmitLeave's switch to unpaid personal work at once.
            set { SetField(ref _newType, value); OnPropertyChanged(nameof(NewTypeLabel)); RefreshWorkingDays(); }
        }
        public System.DateTime NewStart
        {
            get => _newStart;
            // Each date change recounts working days. While the end date is before the start date,
            // the count shows 0.
            set { SetField(ref _newStart, value); RefreshWorkingDays(); }
        }
        public System.DateTime NewEnd
        {
            get => _newEnd;
            set { SetField(ref _newEnd, value); RefreshWorkingDays(); }
        }
        public string NewReason    { get => _newReason;    set => SetField(ref _newReason, value); }
        public bool   ShowForm     { get => _showForm;     set => SetField(ref _showForm, value); }
        public int    CalculatedDays { get => _calculatedDays; set => SetField(ref _calculatedDays, value); }

        /// <summary>
        /// Any type not listed falls back to the enum member's name.
        /// </summary>
        public string NewTypeLabel => _newType switch
        {
            LeaveType.Annual            => "Annual Leave (Paid)",
            LeaveType.AnnualPersonalWork => "Personal Work – Unpaid",
            LeaveType.SickLeave         => "Sick Leave (Paid)",
            _                           => _newType.ToString()
        };

        // ── Balance display ───────────────────────────────────────
        private decimal _annualRemaining, _annualUsed, _annualEntitlement;
        private decimal _sickRemaining,  _sickUsed,  _sickEntitlement;
        private decimal _unpaidDays;

        private int _activeTab = 0;
        public int ActiveTab
        {
            get => _activeTab;
            // Switching tabs rebuilds the filtered list from the LeaveRecords already loaded,
            // without going back to the repository.
            set { SetField(ref _activeTab, value); ApplyLeaveFilter(); }
        }

        private void ApplyLeaveFilter()
        {
            FilteredLeaveRecords.Clear();
            foreach (var item in LeaveRecords)
            {
                // Tab 0 shows every record, and any other tab index shows only pending ones. For
                // example, with three records of which one is pending, tab 1 lists just that one.
                if (_activeTab == 0 || item.Status == LeaveStatus.Pending)
                    FilteredLeaveRecords.Add(item);
            }
        }

        public decimal AnnualEntitlement { get => _annualEntitlement; set => SetField(ref _annualEntitlement, value); }
        public decimal AnnualUsed        { get => _annualUsed;        set => SetField(ref _annualUsed, value); }
        public decimal AnnualRemaining   { get => _annualRemaining;   set => SetField(ref _annualRemaining, value); }
        public decimal SickEntitlement   { get => _sickEntitlement;   set => SetField(ref _sickEntitlement, value); }
        public decimal SickUsed          { get => _sickUsed;          set => SetField(ref _sickUsed, value); }
        public decimal SickRemaining     { get => _sickRemaining;     set => SetField(ref _sickRemaining, value); }
        public decimal UnpaidDays        { get => _unpaidDays;        set => SetField(ref _unpaidDays, value); }

        // ── Lists ─────────────────────────────────────────────────
        public ObservableCollection<Employee>       Employees    { get; } = new();
        public ObservableCollection<EmployeeLeave>  LeaveRecords { get; } = new();
        public ObservableCollection<EmployeeLeave>  PendingLeaves { get; } = new();
        public ObservableCollection<LeaveBalance>   Balances     { get; } = new();

        // ── Commands ──────────────────────────────────────────────
        public RelayCommand ShowFormCommand  { get; }
        public RelayCommand SubmitLeaveCommand { get; }
        public RelayCommand CancelFormCommand  { get; }
        public RelayCommand ApproveCommand     { get; }
        public RelayCommand RejectCommand      { get; }
        public RelayCommand CancelLeaveCommand { get; }
        public RelayCommand RefreshCommand     { get; }

        public LeaveViewModel(LeaveRepository leaveRepo, EmployeeRepository empRepo,
                              ScheduleRepository schedRepo, ScheduleResolver resolver)
        {
            _leaveRepo = leaveRepo; _empRepo = empRepo;
            _schedRepo = schedRepo; _resolver = resolver;

            // The form is cleared before it is shown, so the type, dates and reason from an
            // earlier attempt are not reused.
            ShowFormCommand    = new RelayCommand(() => { ClearForm(); ShowForm = true; });
            // Submit is enabled only while the form is visible.
            SubmitLeaveCommand = new RelayCommand(SubmitLeave, () => ShowForm);
            CancelFormCommand  = new RelayCommand(() => ShowForm = false);
            ApproveCommand     = new RelayCommand(ApproveLeave,  () => CanApprove);
            RejectCommand      = new RelayCommand(RejectLeave,   () => CanReject);
            CancelLeaveCommand = new RelayCommand(CancelLeave,   () => CanCancel);
            RefreshCommand     = new RelayCommand(Refresh);
        }

        public void OnActivated() => Refresh();

        private void Refresh()
        {
            Employees.Clear();
            foreach (var e in _empRepo.GetAll(false)) Employees.Add(e);
            // A non-admin with a known user sees only their own record. Selecting it loads their
            // data through the setter, then the method returns before the pending queue is
            // reloaded. If their id is missing from the list, the selection becomes null and
            // nothing is reloaded.
            if (!AppSession.IsAdmin && AppSession.CurrentUser != null) 
            { 
                SelectedEmployee = Employees.FirstOrDefault(e => e.Id == AppSession.CurrentUser.Id); 
                return; 
            } 
            
            PendingLeaves.Clear(); 
            foreach (var l in _leaveRepo.GetPending()) PendingLeaves.Add(l);
            // For admins, the current selection is reloaded, or on the first visit the first
            // employee is selected. With no employees, nothing is loaded.
            if (SelectedEmployee != null) LoadForEmployee(SelectedEmployee.Id);
            else if (Employees.Any()) SelectedEmployee = Employees.First();
        }

        public void LoadForEmployee(int employeeId)
        {
            LeaveRecords.Clear();
            // LeaveRecords must be filled before ApplyLeaveFilter runs, because the filter copies
            // from it.
            foreach (var l in _leaveRepo.GetByEmployee(employeeId)) LeaveRecords.Add(l);
            ApplyLeaveFilter();

            Balances.Clear();
            var allBalances = _leaveRepo.GetBalancesByEmployee(employeeId);
            var currentYear = System.DateTime.Today.Year;

            // ── Ensure the current year's balance always exists ──────
            // This handles:
            //   • Brand-new employee who has never submitted leave
            //   • Jan 1 rollover where no leave submitted yet this year
            // We create it proactively so admin always sees the current year
            if (!allBalances.Any(b => b.Year == currentYear))
            {
                // The same two figures, 21 and 14, are also passed in SubmitLeave and
                // ApproveLeave. Insert needs allBalances to be a mutable list.
                var newBalance = _leaveRepo.GetOrCreateBalance(
                    employeeId, currentYear, 21m, 14m);
                allBalances.Insert(0, newBalance); // current year first
            }

            foreach (var b in allBalances) Balances.Add(b);

            // Summary panel always shows the CURRENT year balance
            var cur = allBalances.FirstOrDefault(b => b.Year == currentYear)
                   ?? allBalances.FirstOrDefault(); // fallback for past-only employees

            if (cur != null)
            {
                AnnualEntitlement = cur.AnnualEntitlement;
                AnnualUsed        = cur.AnnualUsed;
                AnnualRemaining   = cur.AnnualRemaining;
                SickEntitlement   = cur.SickEntitlement;
                SickUsed          = cur.SickUsed;
                SickRemaining     = cur.SickRemaining;
                UnpaidDays        = cur.UnpaidDays;
            }
            else
            {
                AnnualRemaining = AnnualUsed = AnnualEntitlement = 0;
                SickRemaining   = SickUsed   = SickEntitlement   = 0;
                UnpaidDays      = 0;
            }
        }

        private void SubmitLeave()
        {
            // An admin files for the selected employee, or for themselves when no one is selected.
            // Anyone else always files for themselves. CurrentUser must be set whenever the result
            // falls back to it.
            int empId = AppSession.IsAdmin 
                ? (SelectedEmployee?.Id ?? AppSession.CurrentUser!.Id) // Allow Admin to submit for any employee
                : AppSession.CurrentUser!.Id;
            if (NewEnd < NewStart)
            {
                MessageBox.Show("End date cannot be before start date.", "Validation",
                    MessageBoxButton.OK, MessageBoxImage.Warning); return;
            }

            // The count is recomputed here for empId rather than taken from CalculatedDays, so the
            // stored figure follows the employee the request is actually filed for.
            int days = CalculateWorkingDays(NewStart, NewEnd, empId);
            // Zero means every day in the range is a non-working day. For example, a
            // Saturday-to-Sunday range on a Monday-to-Friday schedule gives 0.
            if (days <= 0)
            {
                MessageBox.Show("The selected range contains no working days.", "Validation",
                    MessageBoxButton.OK, MessageBoxImage.Warning); return;
            }

            // Check for period overlap
            var overlapping = _leaveRepo.GetByEmployee(empId)
                .FirstOrDefault(l => l.Status != LeaveStatus.Rejected
                                  && l.Status != LeaveStatus.Cancelled
                                  && l.StartDate.Date <= NewEnd.Date
                                  && l.EndDate.Date   >= NewStart.Date);
            // Two ranges overlap when each starts on or before the other ends, compared by date
            // only and inclusively. An existing request for the 10th to the 12th blocks a new one
            // for the 12th to the 14th, because 10 ≤ 14 and 12 ≥ 12. Rejected and cancelled
            // requests are ignored, and all other statuses block.
            if (overlapping != null)
            {
                MessageBox.Show(
                    $"This period overlaps with an existing leave request:\n\n" +
                    $"  {overlapping.TypeLabel}\n" +
                    $"  {overlapping.StartDate:MMM dd} – {overlapping.EndDate:MMM dd, yyyy}\n" +
                    $"  Status: {overlapping.StatusLabel}\n\n" +
                    "Please choose different dates.",
                    "Overlapping Leave", MessageBoxButton.OK, MessageBoxImage.Warning);
                return;
            }

            // For Annual: check balance, offer unpaid personal work if insufficient
            if (NewType == LeaveType.Annual)
            {
                // The balance is chosen by the start date's year, so a range that crosses into a
                // new year is checked only against the earlier year.
                var bal = _leaveRepo.GetOrCreateBalance(empId, NewStart.Year, 21m, 14m);
                // For example, 5 requested days against 3 remaining triggers the prompt, while 3
                // against 3 passes.
                if (bal.AnnualRemaining < days)
                {
                    // Not enough → ask if OK to convert to personal work
                    var confirm = MessageBox.Show(
                        $"Insufficient annual balance.\n\n" +
                        $"Requested: {days} day(s)   Available: {bal.AnnualRemaining} day(s)\n\n" +
                        $"Would you like to apply as Unpaid (Personal Work) instead?",
                        "Insufficient Balance",
                        MessageBoxButton.YesNo, MessageBoxImage.Question);
                    // Yes turns the request into unpaid personal work and carries on. No returns
                    // with nothing saved and the form still open.
                    if (confirm == MessageBoxResult.Yes) NewType = LeaveType.AnnualPersonalWork;
                    else return;
                }
            }

            var leave = new EmployeeLeave
            {
                EmployeeId  = empId,
                Type        = NewType,
                Status      = LeaveStatus.Pending,
                StartDate   = NewStart,
                EndDate     = NewEnd,
                WorkingDays = days,
                Reason      = NewReason?.Trim(),
                AppliedOn   = System.DateTime.Now
            };

            // The key returned by the repository is written back so the in-memory request carries
            // its stored id.
            leave.Id = _leaveRepo.Insert(leave);

            MessageBox.Show(
                $"Leave request submitted successfully.\n\n" +
                $"Type: {leave.TypeLabel}\n" +
                $"Duration: {days} working day(s)\n" +
                $"Status: Pending manager approval",
                "Submitted", MessageBoxButton.OK, MessageBoxImage.Information);

            ShowForm = false;
            // Reloading by empId keeps an admin who filed for another employee on that employee.
            RefreshKeepEmployee(empId);
        }

        private void ApproveLeave()
        {
            if (SelectedLeave == null) return;
            int empId = SelectedLeave.EmployeeId;
            // The reviewer name falls back to "Admin" when no user is set. A false result is only
            // reported, and nothing is refreshed.
            bool ok = _leaveRepo.Approve(SelectedLeave.Id, AppSession.CurrentUser?.FullName ?? "Admin", 21m, 14m);
            if (!ok)
            {
                MessageBox.Show("Could not approve this leave (may already be processed).", "Error",
                    MessageBoxButton.OK, MessageBoxImage.Warning); return;
            }
            // The day count in this message comes from the in-memory selection, not from the
            // repository.
            MessageBox.Show($"Leave approved.\n{SelectedLeave.WorkingDays} day(s) deducted from {SelectedLeave.TypeLabel} balance.",
                "Approved", MessageBoxButton.OK, MessageBoxImage.Information);
            RefreshKeepEmployee(empId);
        }

        private void RejectLeave()
        {
            if (SelectedLeave == null) return;
            int empId = SelectedLeave.EmployeeId;

            // Show rejection reason dialog (optional)
            var reasonDialog = new Views.RejectReasonDialog
            {
                Owner = System.Windows.Application.Current.MainWindow
            };
            string rejectReason = "";
            // Confirming the dialog uses its reason, which may be empty. Dismissing it asks once
            // more, and only Yes goes on to reject with an empty reason.
            if (reasonDialog.ShowDialog() == true)
                rejectReason = reasonDialog.Reason ?? "";
            else
            {
                var confirm = MessageBox.Show("Reject this leave without a reason?",
                    "Confirm Rejection", MessageBoxButton.YesNo, MessageBoxImage.Question);
                if (confirm != MessageBoxResult.Yes) return;
            }

            _leaveRepo.Reject(SelectedLeave.Id, AppSession.CurrentUser?.FullName ?? "Admin", rejectReason);
            MessageBox.Show("Leave request rejected.", "Rejected",
                MessageBoxButton.OK, MessageBoxImage.Information);
            RefreshKeepEmployee(empId);
        }

        private void CancelLeave()
        {
            if (SelectedLeave == null) return;
            int empId = SelectedLeave.EmployeeId;
            var confirm = MessageBox.Show(
                $"Cancel this leave request?\n" +
                $"{SelectedLeave.TypeLabel}  {SelectedLeave.StartDate:MMM dd} – {SelectedLeave.EndDate:MMM dd, yyyy}",
                "Confirm Cancellation", MessageBoxButton.YesNo, MessageBoxImage.Question);
            if (confirm != MessageBoxResult.Yes) return;

            _leaveRepo.Cancel(SelectedLeave.Id);
            MessageBox.Show("Leave cancelled and balance refunded (if applicable).",
                "Cancelled", MessageBoxButton.OK, MessageBoxImage.Information);
            RefreshKeepEmployee(empId);
        }

        /// <summary>
        /// Rebuilds the employee list and the pending queue for every role, unlike Refresh. It then
        /// reselects employeeId by writing the backing field and raising the notification directly,
        /// followed by a single explicit LoadForEmployee. If that employee is no longer listed, the
        /// old selection and its lists stay as they were.
        /// </summary>
        private void RefreshKeepEmployee(int employeeId)
        {
            Employees.Clear();
            foreach (var e in _empRepo.GetAll(false)) Employees.Add(e);
            PendingLeaves.Clear();
            foreach (var l in _leaveRepo.GetPending()) PendingLeaves.Add(l);
            var toSelect = Employees.FirstOrDefault(e => e.Id == employeeId);
            if (toSelect != null)
            {
                _selectedEmployee = toSelect; OnPropertyChanged(nameof(SelectedEmployee));
                LoadForEmployee(employeeId);
            }
        }

        private int CalculateWorkingDays(System.DateTime start, System.DateTime end, int employeeId)
        {
            var emp      = _empRepo.GetById(employeeId);
            // An unknown id falls back to a blank Employee, so counting still runs with whatever
            // schedule the resolver returns for it.
            var schedule = _resolver.Resolve(emp ?? new Employee());
            int count    = 0;
            // Both ends count and times of day are dropped. A Monday-to-Sunday range on a
            // Monday-to-Friday schedule gives 5, and a start after the end gives 0 because the
            // loop never runs.
            for (var d = start.Date; d <= end.Date; d = d.AddDays(1))
                if (schedule.IsWorkDay(d.DayOfWeek)) count++;
            return count;
        }

        private void RefreshWorkingDays()
        {
            if (NewEnd >= NewStart)
            {
                // With no selected employee and no logged-in user, the id is 0 and the previous
                // count is kept.
                int empId = SelectedEmployee?.Id ?? AppSession.CurrentUser?.Id ?? 0;
                if (empId > 0) CalculatedDays = CalculateWorkingDays(NewStart, NewEnd, empId);
            }
            else CalculatedDays = 0;
        }

        private void ClearForm()
        {
            // Reset first: the date setters below work the count out again for a selected employee.
            CalculatedDays = 0;
            NewType  = LeaveType.Annual;
            NewStart = System.DateTime.Today;
            NewEnd   = System.DateTime.Today;
            NewReason = string.Empty;
        }
    }
}
