/*
 * Runs the attendance screen. An employee clocks in and out against today's record, and a filtered
 * log of records is loaded with totals for worked, late and overtime. Timekeepers can edit single
 * records, approve or reject overtime singly or across the filter, delete and recalculate records,
 * and move records to and from .xlsx workbooks. Every path that changes times reloads the
 * employee, resolves a schedule through the resolver, runs AttendanceCalculator.Calculate on the
 * record, saves it through the attendance repository and then calls LoadLog. FilterFrom, FilterTo
 * and FilterEmployee are shared state read by the log, recalculation, bulk actions, deletion and
 * export, while confirmation counts come from LogRecords as last loaded.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using Microsoft.Win32;
using PayrollApp.Data;
using PayrollApp.Helpers;
using PayrollApp.Logic;
using PayrollApp.Models;

namespace PayrollApp.ViewModels
{
    /// <summary>
    /// OnActivated, from IActivatable, is the entry point that fills Employees and the log. The
    /// commands then act on that loaded state, and AppSession role checks decide both which
    /// commands are enabled and whose records are shown.
    /// </summary>
    public class AttendanceViewModel : BaseViewModel, IActivatable
    {
        /// <summary>
        /// Set once in the constructor. The resolver turns an Employee into the schedule whose
        /// BreakMinutes is used at clock-in and which every AttendanceCalculator.Calculate call
        /// receives.
        /// </summary>
        private readonly AttendanceRepository _attRepo;
        private readonly EmployeeRepository   _empRepo;
        private readonly ScheduleRepository   _schedRepo;
        private readonly ScheduleResolver     _resolver;

        /// <summary>
        /// Employees is refilled on each activation. LogRecords holds exactly what LoadLog last
        /// read; export writes these rows, and the bulk actions count from them for their empty
        /// checks and confirmation text.
        /// </summary>
        public ObservableCollection<Employee>         Employees   { get; } = new ObservableCollection<Employee>();
        public ObservableCollection<AttendanceRecord> LogRecords  { get; } = new ObservableCollection<AttendanceRecord>();

        // ── Clock panel ─────────────────────────────────────────────────────
        private Employee           _clockEmployee;
        /// <summary>
        /// The record for ClockEmployee dated DateTime.Today, or null when none exists; it is only
        /// assigned by RefreshTodayStatus.
        /// </summary>
        private AttendanceRecord   _todayRecord;
        private string             _clockStatus;

        public Employee ClockEmployee
        {
            get => _clockEmployee;
            // RefreshTodayStatus runs on every assignment, so the clock buttons and status line
            // follow the chosen employee at once.
            set { SetField(ref _clockEmployee, value); RefreshTodayStatus(); }
        }
        public AttendanceRecord TodayRecord
        {
            get => _todayRecord;
            // CanClockIn and CanClockOut are computed from this record, so their change
            // notifications are raised here by hand; without them, bindings would keep showing the
            // old values.
            set { SetField(ref _todayRecord, value); OnPropertyChanged(nameof(CanClockIn)); OnPropertyChanged(nameof(CanClockOut)); }
        }
        /// <summary>
        /// Clock-in is allowed when there is no record for today, or when one exists without a
        /// ClockIn, for example a record created only to hold notes.
        /// </summary>
        public bool  CanClockIn  => ClockEmployee != null && (TodayRecord == null || !TodayRecord.ClockIn.HasValue);
        /// <summary>
        /// Clock-out needs ClockIn set and ClockOut still empty, so a finished record disables both
        /// clock buttons.
        /// </summary>
        public bool  CanClockOut => TodayRecord != null && TodayRecord.ClockIn.HasValue && !TodayRecord.ClockOut.HasValue;
        public string ClockStatus { get => _clockStatus; set => SetField(ref _clockStatus, value); }

        // ── Filter ──────────────────────────────────────────────────────────
        private Employee _filterEmployee;
        /// <summary>
        /// The default range runs from the first of the current month to today, e.g. on the 17th it
        /// covers days 1 through 17.
        /// </summary>
        private DateTime _filterFrom = new DateTime(DateTime.Today.Year, DateTime.Today.Month, 1);
        private DateTime _filterTo   = DateTime.Today;

        /// <summary>
        /// A null FilterEmployee or one with Id 0 or less means all employees everywhere the filter
        /// is read. Changing any filter value does not reload anything; LoadLogCommand has to run.
        /// </summary>
        public Employee FilterEmployee { get => _filterEmployee; set => SetField(ref _filterEmployee, value); }
        public DateTime FilterFrom     { get => _filterFrom;     set => SetField(ref _filterFrom, value);     }
        public DateTime FilterTo       { get => _filterTo;       set => SetField(ref _filterTo, value);       }

        /// <summary>
        /// Backing fields for the log totals, written only by LoadLog from the records it read.
        /// </summary>
        private double _totalWorked;
        private double _totalLate;
        private double _totalOT;

        /// <summary>
        /// Worked and overtime totals are converted from minutes to hours, while late time stays in
        /// minutes.
        /// </summary>
        public double TotalWorkedHours { get => _totalWorked; set => SetField(ref _totalWorked, value); }
        public double TotalLateMinutes { get => _totalLate;   set => SetField(ref _totalLate, value);   }
        public double TotalOTHours     { get => _totalOT;     set => SetField(ref _totalOT, value);     }

        // ── Edit panel ──────────────────────────────────────────────────────
        private AttendanceRecord _selectedRecord;
        /// <summary>
        /// LoadEditPanel and LoadLog reset this to false and only OpenEdit sets it true;
        /// SaveEditCommand is enabled only while it is true.
        /// </summary>
        private bool             _showEditPanel;
        /// <summary>
        /// Edit fields hold text in HH:mm form and are parsed only when SaveEdit runs, so typing
        /// never changes the record.
        /// </summary>
        private string           _editClockIn;
        private string           _editClockOut;
        private int              _editBreakMin;
        private string           _editNotes;
        private AttendanceStatus _editStatus;

        public AttendanceRecord SelectedRecord
        {
            get => _selectedRecord;
            set
            {
                // The order matters: store the selection, reload the edit fields (which also hides
                // the panel), then notify the computed properties that read SelectedRecord.
                SetField(ref _selectedRecord, value);
                LoadEditPanel(value);
                OnPropertyChanged(nameof(CanApproveOT));
                OnPropertyChanged(nameof(CanRejectOT));
                OnPropertyChanged(nameof(HasSelection));
            }
        }
        public bool HasSelection => SelectedRecord != null;

        public bool ShowEditPanel
        {
            get => _showEditPanel;
            set => SetField(ref _showEditPanel, value);
        }

        public string           EditClockIn   { get => _editClockIn;   set => SetField(ref _editClockIn, value);   }
        public string           EditClockOut  { get => _editClockOut;  set => SetField(ref _editClockOut, value);  }
        public int              EditBreakMin  { get => _editBreakMin;  set => SetField(ref _editBreakMin, value);  }
        public string           EditNotes     { get => _editNotes;     set => SetField(ref _editNotes, value);     }
        public AttendanceStatus EditStatus    { get => _editStatus;    set => SetField(ref _editStatus, value);    }

        // ── OT approval ─────────────────────────────────────────────────────
        public bool CanApproveOT =>
            AppSession.IsAdminOrTimekeeper
            && SelectedRecord != null
            && SelectedRecord.OvertimeMinutes > 0
            && SelectedRecord.OvertimeStatus != OvertimeStatus.Approved
            && !SelectedRecord.IsLocked;

        /// <summary>
        /// Mirrors CanApproveOT. Both need the right role, positive overtime, an unlocked record
        /// and a current status different from the target, so a Pending record enables both actions
        /// and an Approved one only rejection.
        /// </summary>
        public bool CanRejectOT =>
            AppSession.IsAdminOrTimekeeper
            && SelectedRecord != null
            && SelectedRecord.OvertimeMinutes > 0
            && SelectedRecord.OvertimeStatus != OvertimeStatus.Rejected
            && !SelectedRecord.IsLocked;

        // ── Role property ───────────────────────────────────────────────────
        public Visibility IsAdminVisible =>
            AppSession.IsAdminOrTimekeeper ? Visibility.Visible : Visibility.Collapsed;

        /// <summary>
        /// Employee-role users cannot pick another person; OnActivated preselects their own entry
        /// instead.
        /// </summary>
        public bool CanChangeClockEmployee => AppSession.IsAdminOrTimekeeper;

        /// <summary>
        /// Collapses the employee filter for other roles, matching LoadLog, which ignores
        /// FilterEmployee for employee-role sessions.
        /// </summary>
        public Visibility FilterEmployeeVisible =>
            AppSession.IsAdminOrTimekeeper ? Visibility.Visible : Visibility.Collapsed;

        // ── Commands ────────────────────────────────────────────────────────
        public RelayCommand ClockInCommand            { get; }
        public RelayCommand ClockOutCommand           { get; }
        public RelayCommand LoadLogCommand            { get; }
        public RelayCommand RecalcCommand             { get; }
        public RelayCommand ExportCommand             { get; }
        public RelayCommand ImportCommand             { get; }
        public RelayCommand OpenEditCommand           { get; }
        public RelayCommand SaveEditCommand           { get; }
        public RelayCommand CancelEditCommand         { get; }
        public RelayCommand ApproveOTCommand          { get; }
        public RelayCommand RejectOTCommand           { get; }
        public RelayCommand ApproveAllPendingOTCommand { get; }
        public RelayCommand RejectAllPendingOTCommand  { get; }
        public RelayCommand ApproveAllOTCommand        { get; }
        public RelayCommand RejectAllOTCommand         { get; }
        public RelayCommand DeleteFilteredCommand      { get; }

        public AttendanceViewModel(
            AttendanceRepository attRepo,
            EmployeeRepository   empRepo,
            ScheduleRepository   schedRepo,
            ScheduleResolver     resolver)
        {
            _attRepo   = attRepo;
            _empRepo   = empRepo;
            _schedRepo = schedRepo;
            _resolver  = resolver;

            // The clock predicates read the computed CanClockIn and CanClockOut, so they follow
            // ClockEmployee and TodayRecord.
            ClockInCommand = new RelayCommand(DoClockIn, () => CanClockIn);
            ClockOutCommand = new RelayCommand(DoClockOut, () => CanClockOut);
            LoadLogCommand  = new RelayCommand(LoadLog);
            RecalcCommand   = new RelayCommand(RecalcAll, () => AppSession.IsAdminOrTimekeeper);
            // Export is enabled only when the loaded log has rows, because it writes LogRecords
            // rather than querying again.
            ExportCommand   = new RelayCommand(ExportToExcel,
                                               () => LogRecords.Any());
            ImportCommand   = new RelayCommand(ImportFromExcel,
                                               () => AppSession.IsAdminOrTimekeeper);
            // Editing needs the role, a selection and an unlocked record; SaveEdit itself does not
            // check the lock again.
            OpenEditCommand = new RelayCommand(OpenEdit,
                                               () => AppSession.IsAdminOrTimekeeper
                                                     && SelectedRecord != null
                                                     && !SelectedRecord.IsLocked);
            SaveEditCommand = new RelayCommand(SaveEdit, () => ShowEditPanel);
            // Cancel only hides the panel. The record is untouched because SaveEdit is the only
            // place where edit fields are copied onto it.
            CancelEditCommand = new RelayCommand(() => ShowEditPanel = false);
            ApproveOTCommand = new RelayCommand(ApproveOT, () => CanApproveOT);
            RejectOTCommand  = new RelayCommand(RejectOT,  () => CanRejectOT);
            // The bulk commands are gated only by role; the case with nothing to act on is handled
            // inside each method with a message.
            ApproveAllPendingOTCommand = new RelayCommand(ApproveAllPendingOT, () => AppSession.IsAdminOrTimekeeper);
            RejectAllPendingOTCommand  = new RelayCommand(RejectAllPendingOT,  () => AppSession.IsAdminOrTimekeeper);
            ApproveAllOTCommand        = new RelayCommand(ApproveAllOT,        () => AppSession.IsAdminOrTimekeeper);
            RejectAllOTCommand         = new RelayCommand(RejectAllOT,         () => AppSession.IsAdminOrTimekeeper);
            DeleteFilteredCommand      = new RelayCommand(DeleteFiltered,                    () => AppSession.IsAdminOrTimekeeper);
        }

        /// <summary>
        /// Employees is reloaded on each activation through GetAll(false). For an employee-role
        /// session, the clock employee is the entry whose Id equals the current user's Id; without
        /// a match it becomes null and both clock buttons disable. Other roles keep whatever
        /// employee they last chose.
        /// </summary>
        public void OnActivated()
        {
            Employees.Clear();
            foreach (var e in _empRepo.GetAll(false))
                Employees.Add(e);

            if (AppSession.IsEmployee && AppSession.CurrentUser != null)
                ClockEmployee = Employees.FirstOrDefault(e => e.Id == AppSession.CurrentUser.Id);

            // The log is loaded last, after ClockEmployee is set, so its setter has already
            // refreshed today's status.
            LoadLog();
        }

        // ── Clock In/Out ──────────────────────────────────────────────────

        private void DoClockIn()
        {
            // The employee is re-read by Id so the grace period and schedule are current rather
            // than taken from the list entry.
            if (ClockEmployee == null) return;
            var now   = DateTime.Now;
            var emp   = _empRepo.GetById(ClockEmployee.Id);
            var sched = _resolver.Resolve(emp);

            // The schedule's BreakMinutes is handed to the repository at clock-in and becomes the
            // record's break. Late time is not worked out by this call, hence the recalculation
            // that follows.
            _attRepo.ClockIn(ClockEmployee.Id, now, sched.BreakMinutes);

            // Recalculate late immediately
            var record = _attRepo.GetByEmployeeAndDate(ClockEmployee.Id, DateTime.Today);
            if (record != null)
            {
                AttendanceCalculator.Calculate(record, sched, emp.GracePeriodMinutes);
                _attRepo.Save(record);
            }

            RefreshTodayStatus();
            LoadLog();
            // F0 rounds the late minutes for display, e.g. 12.4 shows as "Late by 12 minutes"; no
            // late line appears when the record is missing or LateMinutes is 0.
            string lateMsg = record != null && record.LateMinutes > 0
                ? $"\n⚠ Late by {record.LateMinutes:F0} minutes." : "";
            HandyControl.Controls.MessageBox.Show($"Clocked IN at {now:HH:mm:ss}{lateMsg}",
                            "Clock In", MessageBoxButton.OK, MessageBoxImage.Information);
        }

        /// <summary>
        /// Uses TodayRecord as left by the last RefreshTodayStatus: clock-out is written by record
        /// Id, the record is read back, recalculated and saved, and a summary with worked hours,
        /// late minutes and any overtime is shown.
        /// </summary>
        private void DoClockOut()
        {
            if (TodayRecord == null) return;
            var now   = DateTime.Now;
            var emp   = _empRepo.GetById(ClockEmployee.Id);
            var sched = _resolver.Resolve(emp);

            _attRepo.ClockOut(TodayRecord.Id, now);

            // Recalculate. The record is found by its own work date, which is yesterday when the
            // shift ran past midnight.
            var updated = _attRepo.GetByEmployeeAndDate(ClockEmployee.Id, TodayRecord.WorkDate);
            if (updated != null)
            {
                AttendanceCalculator.Calculate(updated, sched, emp.GracePeriodMinutes);
                _attRepo.Save(updated);

                // Overtime is shown in hours with two decimals, e.g. 90 minutes gives "OT: 1.50 h
                // (pending approval)".
                string otMsg = updated.OvertimeMinutes > 0
                    ? $"\n⏱ OT: {updated.OvertimeMinutes / 60.0:F2} h (pending approval)"
                    : "";

                HandyControl.Controls.MessageBox.Show(
                    $"Clocked OUT at {now:HH:mm:ss}\n\n" +
                    $"Worked : {updated.WorkedMinutes / 60.0:F2} h\n" +
                    $"Late   : {updated.LateMinutes:F0} min{otMsg}",
                    "Clock Out", MessageBoxButton.OK, MessageBoxImage.Information);
            }
            // Runs even when the record could not be read back, so the status line and clock
            // buttons still reflect what is stored.
            RefreshTodayStatus();
            LoadLog();
        }

        // ── Log ───────────────────────────────────────────────────────────

        public void LoadLog()
        {
            // Clearing first and hiding the edit panel keeps the editor from staying open over a
            // record that may no longer be listed.
            LogRecords.Clear();
            ShowEditPanel = false;

            List<AttendanceRecord> records;

            // An employee-role session always sees only its own records, whatever FilterEmployee
            // holds. Otherwise the filter employee is used, or every employee in the range.
            if (AppSession.IsEmployee && AppSession.CurrentUser != null)
            {
                records = _attRepo.GetByEmployee(AppSession.CurrentUser.Id, FilterFrom, FilterTo);
            }
            else if (FilterEmployee != null && FilterEmployee.Id > 0)
            {
                records = _attRepo.GetByEmployee(FilterEmployee.Id, FilterFrom, FilterTo);
            }
            else
            {
                records = _attRepo.GetByDateRange(FilterFrom, FilterTo);
            }

            foreach (var r in records)
                LogRecords.Add(r);

            // Totals come from the same list that was displayed, e.g. worked minutes of 480, 450
            // and 510 sum to 1440 and show as 24.0 hours.
            TotalWorkedHours = records.Sum(r => r.WorkedMinutes) / 60.0;
            TotalLateMinutes = records.Sum(r => r.LateMinutes);
            TotalOTHours     = records.Sum(r => r.OvertimeMinutes) / 60.0;
        }

        /// <summary>
        /// Records are re-read from the repository for the filter rather than taken from
        /// LogRecords, and there is no employee-role branch. Locked records and records whose
        /// employee can no longer be found are skipped, and only saved records are counted.
        /// </summary>
        private void RecalcAll()
        {
            bool confirm = HandyControl.Controls.MessageBox.Show(
                "Recalculate all unlocked records in the current filter range?\n\n" +
                "Existing admin OT approvals are preserved when the OT amount is unchanged.",
                "Confirm Recalculation", MessageBoxButton.YesNo, MessageBoxImage.Question)
                == MessageBoxResult.Yes;
            if (!confirm) return;

            var records = FilterEmployee != null && FilterEmployee.Id > 0
                ? _attRepo.GetByEmployee(FilterEmployee.Id, FilterFrom, FilterTo)
                : _attRepo.GetByDateRange(FilterFrom, FilterTo);

            int updated = 0;
            foreach (var rec in records)
            {
                if (rec.IsLocked) continue;
                var emp   = _empRepo.GetById(rec.EmployeeId);
                if (emp == null) continue;
                var sched = _resolver.Resolve(emp);
                AttendanceCalculator.Calculate(rec, sched, emp.GracePeriodMinutes);
                _attRepo.Save(rec);
                updated++;
            }
            // Reloading picks up the saved values and resets the totals before the count is shown.
            LoadLog();
            HandyControl.Controls.MessageBox.Show($"Recalculation complete. {updated} record(s) updated.",
                            "Done", MessageBoxButton.OK, MessageBoxImage.Information);
        }

        // ── Edit panel ────────────────────────────────────────────────────

        private void LoadEditPanel(AttendanceRecord r)
        {
            // Hiding first means any change of selection closes an open editor. A null selection
            // returns early and leaves the edit fields holding the previous record's values.
            ShowEditPanel = false;
            if (r == null) return;

            // A missing time becomes an empty string, which SaveEdit reads back as clearing that
            // time.
            EditClockIn   = r.ClockIn?.ToString("HH:mm") ?? "";
            EditClockOut  = r.ClockOut?.ToString("HH:mm") ?? "";
            EditBreakMin  = r.BreakMinutes;
            EditNotes     = r.Notes ?? "";
            EditStatus    = r.Status;
        }

        /// <summary>
        /// The fields are reloaded from the record here, so anything typed before a Cancel is
        /// thrown away when the editor reopens.
        /// </summary>
        private void OpenEdit()
        {
            if (SelectedRecord == null) return;
            LoadEditPanel(SelectedRecord);
            ShowEditPanel = true;
        }

        private void SaveEdit()
        {
            // Both times are parsed before anything is written onto the selected record, so a
            // validation failure leaves it as it was.
            if (SelectedRecord == null) return;
            // Changes are made directly on the listed object, so the row reflects them even before
            // the log reloads.
            var r = SelectedRecord;

            // Parse times — treat as local time for same day as work date. TryParseTime reads
            // times of day only (as the import does), so a bare "8" is refused, not read as days.
            var clockIn = TryParseTime(EditClockIn, r.WorkDate);
            // Empty text is accepted and clears the time to null; only non-empty text that does
            // not parse stops the save.
            if (!string.IsNullOrWhiteSpace(EditClockIn) && clockIn == null)
            { HandyControl.Controls.MessageBox.Show("Invalid Clock In time. Use HH:mm format.", "Validation", MessageBoxButton.OK, MessageBoxImage.Warning); return; }

            var clockOut = TryParseTime(EditClockOut, r.WorkDate);
            if (!string.IsNullOrWhiteSpace(EditClockOut) && clockOut == null)
            { HandyControl.Controls.MessageBox.Show("Invalid Clock Out time. Use HH:mm format.", "Validation", MessageBoxButton.OK, MessageBoxImage.Warning); return; }

            // Both times are built on WorkDate's own date, e.g. "17:30" becomes that day at 17:30.
            // A clock-out typed earlier than the clock-in stays on the same date and is passed to
            // the calculator as it is.
            r.ClockIn      = clockIn;
            r.ClockOut     = clockOut;
            r.BreakMinutes = EditBreakMin;
            r.Notes        = EditNotes;
            r.Status       = EditStatus;

            // If the employee no longer exists, the resolver receives a blank Employee and the
            // calculation uses a 5-minute grace period.
            var emp   = _empRepo.GetById(r.EmployeeId);
            var sched = _resolver.Resolve(emp ?? new Employee());
            AttendanceCalculator.Calculate(r, sched, emp?.GracePeriodMinutes ?? 5);
            _attRepo.Save(r);

            // The panel is hidden before LoadLog, which would also hide it, so the success message
            // appears over a closed editor.
            ShowEditPanel = false;
            LoadLog();
            HandyControl.Controls.MessageBox.Show(
                $"Record updated.\n" +
                $"Worked: {r.WorkedMinutes / 60.0:F2} h  " +
                $"Late: {r.LateMinutes:F0} min  " +
                $"OT: {r.OvertimeMinutes / 60.0:F2} h ({r.OvertimeStatus})",
                "Saved", MessageBoxButton.OK, MessageBoxImage.Information);
        }

        // ── OT approve/reject ─────────────────────────────────────────────

        private void ApproveOT()
        {
            // Id, employee, date and overtime amount are captured before the repository call.
            // After approval, the log entry is swapped for a copy read back from storage so the
            // row shows the new status, and the message uses the amount captured before the
            // change.
            if (SelectedRecord == null) return;

            int      recordId   = SelectedRecord.Id;
            int      empId      = SelectedRecord.EmployeeId;
            DateTime workDate   = SelectedRecord.WorkDate;
            double   savedAmt   = SelectedRecord.OvertimeMinutes;

            _attRepo.ApproveOT(recordId);

            // IndexOf returns -1 when the selected object is not in the current log, and then no
            // row is replaced.
            int idx   = LogRecords.IndexOf(SelectedRecord);
            if (idx >= 0)
            {
                // The stored record is found by employee and work date, the lookup used throughout
                // this class, rather than by recordId.
                var fresh = _attRepo.GetByEmployeeAndDate(empId, workDate);
                if (fresh != null) LogRecords[idx] = fresh;
            }

            OnPropertyChanged(nameof(CanApproveOT));
            OnPropertyChanged(nameof(CanRejectOT));
            HandyControl.Controls.MessageBox.Show(
                $"OT approved: {savedAmt / 60.0:F2} h on {workDate:yyyy-MM-dd}.",
                "OT Approved", MessageBoxButton.OK, MessageBoxImage.Information);
        }

        /// <summary>
        /// Same sequence as ApproveOT: capture the keys, reject through the repository, replace the
        /// log row with the stored copy and notify the two OT flags.
        /// </summary>
        private void RejectOT()
        {
            if (SelectedRecord == null) return;

            int      recordId   = SelectedRecord.Id;
            int      empId      = SelectedRecord.EmployeeId;
            DateTime workDate   = SelectedRecord.WorkDate;

            _attRepo.RejectOT(recordId);

            int idx   = LogRecords.IndexOf(SelectedRecord);
            if (idx >= 0)
            {
                var fresh = _attRepo.GetByEmployeeAndDate(empId, workDate);
                if (fresh != null) LogRecords[idx] = fresh;
            }

            OnPropertyChanged(nameof(CanApproveOT));
            OnPropertyChanged(nameof(CanRejectOT));
            HandyControl.Controls.MessageBox.Show(
                $"OT rejected for {workDate:yyyy-MM-dd}.",
                "OT Rejected", MessageBoxButton.OK, MessageBoxImage.Information);
        }

        /// <summary>
        /// The pending count from LogRecords is used only for the empty check and the confirmation
        /// text. The repository applies the change to the filter range in storage and returns the
        /// number it changed, which is what the final message shows.
        /// </summary>
        private void ApproveAllPendingOT()
        {
            var pending = LogRecords.Count(r => r.OvertimeMinutes > 0 && r.OvertimeStatus == OvertimeStatus.Pending);
            if (pending == 0)
            {
                HandyControl.Controls.MessageBox.Show("No pending overtime records in the current view.",
                                 "Nothing to Approve", MessageBoxButton.OK, MessageBoxImage.Information);
                return;
            }
            bool confirm = HandyControl.Controls.MessageBox.Show(
                $"Approve all {pending} pending overtime record(s) in the current filter?\n\n" +
                "Already approved or rejected records are NOT affected.",
                "Confirm Approve All", MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.Yes;
            if (!confirm) return;

            // An employee Id of 0 is turned into null, which the repository call receives as all
            // employees in the range.
            int empId = FilterEmployee?.Id > 0 ? FilterEmployee.Id : 0;
            int count = _attRepo.ApprovePendingOTByRange(FilterFrom, FilterTo, empId > 0 ? empId : (int?)null);
            LoadLog();
            HandyControl.Controls.MessageBox.Show(
                $"{count} pending overtime record(s) approved.",
                "Done", MessageBoxButton.OK, MessageBoxImage.Information);
        }

        /// <summary>
        /// Mirror of ApproveAllPendingOT: it counts pending rows in the log, confirms, then rejects
        /// pending overtime in the filter range through the repository.
        /// </summary>
        private void RejectAllPendingOT()
        {
            var pending = LogRecords.Count(r => r.OvertimeMinutes > 0 && r.OvertimeStatus == OvertimeStatus.Pending);
            if (pending == 0)
            {
                HandyControl.Controls.MessageBox.Show("No pending overtime records in the current view.",
                                 "Nothing to Reject", MessageBoxButton.OK, MessageBoxImage.Information);
                return;
            }
            bool confirm = HandyControl.Controls.MessageBox.Show(
                $"Reject all {pending} pending overtime record(s) in the current filter?\n\n" +
                "Already approved or rejected records are NOT affected.",
                "Confirm Reject All", MessageBoxButton.YesNo, MessageBoxImage.Warning) == MessageBoxResult.Yes;
            if (!confirm) return;

            int empId = FilterEmployee?.Id > 0 ? FilterEmployee.Id : 0;
            int count = _attRepo.RejectPendingOTByRange(FilterFrom, FilterTo, empId > 0 ? empId : (int?)null);
            LoadLog();
            HandyControl.Controls.MessageBox.Show(
                $"{count} pending overtime record(s) rejected.",
                "Done", MessageBoxButton.OK, MessageBoxImage.Information);
        }

        /// <summary>
        /// Unlike the pending-only action, this approves rejected overtime as well. The
        /// confirmation therefore splits the total into pending and rejected, e.g. 10 overtime rows
        /// with 6 pending and 3 rejected, the remaining 1 being already approved.
        /// </summary>
        private void ApproveAllOT()
        {
            var totalOT = LogRecords.Count(r => r.OvertimeMinutes > 0);
            if (totalOT == 0)
            {
                HandyControl.Controls.MessageBox.Show("No overtime records in the current view.",
                                                      "Nothing to Approve", MessageBoxButton.OK, MessageBoxImage.Information);
                return;
            }
            var pending  = LogRecords.Count(r => r.OvertimeMinutes > 0 && r.OvertimeStatus == OvertimeStatus.Pending);
            var rejected = LogRecords.Count(r => r.OvertimeMinutes > 0 && r.OvertimeStatus == OvertimeStatus.Rejected);

            bool confirm = HandyControl.Controls.MessageBox.Show(
                $"Approve ALL {totalOT} overtime record(s) in the current filter?\n\n" +
                $"  Pending  : {pending}\n" +
                $"  Rejected : {rejected}  ← these will also be approved\n\n" +
                "Already-approved records are skipped.",
                "Confirm Approve All OT", MessageBoxButton.YesNo, MessageBoxImage.Question)
                == MessageBoxResult.Yes;
            if (!confirm) return;

            // Here the employee filter is built directly as a nullable Id: null means every
            // employee in the range.
            int? empId = FilterEmployee?.Id > 0 ? FilterEmployee.Id : (int?)null;
            int count = _attRepo.ApproveAllOTByRange(FilterFrom, FilterTo, empId);
            LoadLog();
            HandyControl.Controls.MessageBox.Show(
                $"{count} overtime record(s) approved.",
                "Done", MessageBoxButton.OK, MessageBoxImage.Information);
        }

        /// <summary>
        /// Mirror of ApproveAllOT in the other direction: approved overtime is rejected too, and
        /// the confirmation lists pending and approved counts.
        /// </summary>
        private void RejectAllOT()
        {
            var totalOT = LogRecords.Count(r => r.OvertimeMinutes > 0);
            if (totalOT == 0)
            {
                HandyControl.Controls.MessageBox.Show("No overtime records in the current view.",
                                                      "Nothing to Reject", MessageBoxButton.OK, MessageBoxImage.Information);
                return;
            }
            var pending  = LogRecords.Count(r => r.OvertimeMinutes > 0 && r.OvertimeStatus == OvertimeStatus.Pending);
            var approved = LogRecords.Count(r => r.OvertimeMinutes > 0 && r.OvertimeStatus == OvertimeStatus.Approved);

            bool confirm = HandyControl.Controls.MessageBox.Show(
                $"Reject ALL {totalOT} overtime record(s) in the current filter?\n\n" +
                $"  Pending  : {pending}\n" +
                $"  Approved : {approved}  ← these will also be rejected\n\n" +
                "Already-rejected records are skipped.",
                "Confirm Reject All OT", MessageBoxButton.YesNo, MessageBoxImage.Warning)
                == MessageBoxResult.Yes;
            if (!confirm) return;

            int? empId = FilterEmployee?.Id > 0 ? FilterEmployee.Id : (int?)null;
            int count = _attRepo.RejectAllOTByRange(FilterFrom, FilterTo, empId);
            LoadLog();
           HandyControl.Controls.MessageBox.Show(
                $"{count} overtime record(s) rejected.",
                "Done", MessageBoxButton.OK, MessageBoxImage.Information);
        }
        /// <summary>
        /// The counts shown before deleting come from LogRecords, e.g. 20 rows with 3 locked
        /// announce 17 deletions. The number reported afterwards is whatever DeleteByRange returns
        /// for the filter range.
        /// </summary>
        private void DeleteFiltered()
        {
            int total    = LogRecords.Count;
            int locked   = LogRecords.Count(r => r.IsLocked);
            int actual   = total - locked;

            if (total == 0)
            {
                HandyControl.Controls.MessageBox.Show("No records in the current filter.", "Nothing to Delete",
                    MessageBoxButton.OK, MessageBoxImage.Information);
                return;
            }

            // The label uses the filter employee's full name only when one with a positive Id is
            // chosen.
            string empLabel = FilterEmployee?.Id > 0 ? FilterEmployee.FullName : "all employees";
            bool confirm = HandyControl.Controls.MessageBox.Show(
                $"Delete {actual} unlocked record(s) for {empLabel}\n" +
                $"from {FilterFrom:yyyy-MM-dd} to {FilterTo:yyyy-MM-dd}?\n\n" +
                (locked > 0 ? $"⚠ {locked} locked record(s) will be skipped.\n\n" : "") +
                "This cannot be undone. Use this to clear records before re-importing a corrected timesheet.",
                "Confirm Delete", MessageBoxButton.YesNo, MessageBoxImage.Warning)
                == MessageBoxResult.Yes;
            if (!confirm) return;

            int? empId = FilterEmployee?.Id > 0 ? FilterEmployee.Id : (int?)null;
            int deleted = _attRepo.DeleteByRange(FilterFrom, FilterTo, empId);
            LoadLog();
            HandyControl.Controls.MessageBox.Show(
                $"{deleted} record(s) deleted." +
                (locked > 0 ? $"\n{locked} locked record(s) were skipped." : ""),
                "Deleted", MessageBoxButton.OK, MessageBoxImage.Information);
        }
        // ── Helpers ───────────────────────────────────────────────────────

        private void RefreshTodayStatus()
        {
            // Only the record dated DateTime.Today is considered. With no employee, the record and
            // status are cleared so both clock buttons disable.
            if (ClockEmployee == null) { TodayRecord = null; ClockStatus = ""; return; }

            // Assigning through the property raises the CanClockIn and CanClockOut notifications.
            TodayRecord = _attRepo.GetByEmployeeAndDate(ClockEmployee.Id, DateTime.Today);

            // A record with neither time set counts as not clocked in.
            if (TodayRecord == null)
                ClockStatus = "Not clocked in today.";
            else if (TodayRecord.ClockIn.HasValue && !TodayRecord.ClockOut.HasValue)
                ClockStatus = $"Clocked in at {TodayRecord.ClockIn:HH:mm}";
            else if (TodayRecord.ClockOut.HasValue)
                ClockStatus = $"{TodayRecord.ClockIn:HH:mm} → {TodayRecord.ClockOut:HH:mm}  " +
                              $"({TodayRecord.WorkedMinutes / 60.0:F2} h worked)";
            else
                ClockStatus = "Not clocked in today.";
        }

        // ── Export ────────────────────────────────────────────────────────

        private void ExportToExcel()
        {
            // Writes LogRecords as loaded. Rows 1 to 4 hold the title block, row 6 holds the
            // headers and data starts at row 7. Column A of the header row holds EmployeeCode,
            // which is what FindHeaderRow looks for, so an exported file can be imported again.
            var dlg = new Microsoft.Win32.SaveFileDialog
            {
                Title      = "Export Attendance Timesheet",
                Filter     = "Excel Workbook|*.xlsx",
                FileName   = BuildExportFileName()
            };
            // ShowDialog returns a nullable bool, and only true, a confirmed file name, continues.
            if (dlg.ShowDialog() != true) return;

            // Any failure while building or saving the workbook, such as the target file being
            // open elsewhere, is shown as a message and does not propagate.
            try
            {
                using (var wb = new ClosedXML.Excel.XLWorkbook())
                {
                    var ws = wb.Worksheets.Add("Attendance");

                    // ── Title row ──────────────────────────────────────────
                    string empLabel = FilterEmployee?.Id > 0
                        ? FilterEmployee.FullName : "All Employees";
                    // Falls back to a fixed name when settings or the company name are null.
                    ws.Cell(1, 1).Value = AppSession.Settings?.CompanyName ?? "PayrollApp";
                    ws.Cell(1, 1).Style.Font.Bold     = true;
                    ws.Cell(1, 1).Style.Font.FontSize = 14;

                    ws.Cell(2, 1).Value = $"Attendance Timesheet  –  {empLabel}";
                    ws.Cell(2, 1).Style.Font.Bold = true;

                    ws.Cell(3, 1).Value = $"Period: {FilterFrom:yyyy-MM-dd}  to  {FilterTo:yyyy-MM-dd}";
                    ws.Cell(3, 1).Style.Font.Italic = true;

                    ws.Cell(4, 1).Value = $"Generated: {DateTime.Now:yyyy-MM-dd HH:mm}";
                    ws.Cell(4, 1).Style.Font.FontColor = ClosedXML.Excel.XLColor.Gray;

                    // ── Header row ─────────────────────────────────────────
                    int h = 6;
                    // These names are the keys ImportFromExcel looks up. EmployeeCode, Date,
                    // ClockIn, ClockOut, BreakMinutes, Status and Notes are read back, while the
                    // calculated columns are ignored on import and recomputed.
                    string[] headers =
                    {
                        "EmployeeCode", "EmployeeName", "Date",
                        "ClockIn", "ClockOut", "BreakMinutes", "Status", "Notes",
                        "WorkedMinutes", "LateMinutes", "EarlyLeaveMinutes",
                        "OvertimeMinutes", "OvertimeStatus", "IsWeekendOT"
                    };
                    // Header cells are written one column at a time, so the header count decides
                    // how many columns are styled.
                    for (int c = 0; c < headers.Length; c++)
                    {
                        var cell = ws.Cell(h, c + 1);
                        cell.Value = headers[c];
                        cell.Style.Font.Bold      = true;
                        cell.Style.Font.FontColor = ClosedXML.Excel.XLColor.White;
                        cell.Style.Fill.BackgroundColor = ClosedXML.Excel.XLColor.FromArgb(30, 58, 95);
                        cell.Style.Alignment.Horizontal = ClosedXML.Excel.XLAlignmentHorizontalValues.Center;
                    }
                    // Calc columns blue header
                    ws.Range(h, 9, h, 14).Style.Fill.BackgroundColor
                        = ClosedXML.Excel.XLColor.FromArgb(70, 90, 120);

                    // ── Data rows ──────────────────────────────────────────
                    int row = h + 1;
                    // Employee code and name fall back to empty text when the record has no loaded
                    // Employee.
                    foreach (var r in LogRecords)
                    {
                        ws.Cell(row, 1).Value = r.Employee?.EmployeeCode ?? "";
                        ws.Cell(row, 2).Value = r.Employee?.FullName     ?? "";
                        // The date is written as a real date value with a display format, so
                        // TryParseDate reads it back through its date-cell branch.
                        ws.Cell(row, 3).Value = r.WorkDate.Date;
                        ws.Cell(row, 3).Style.DateFormat.Format = "yyyy-MM-dd";
                        // Times are written as HH:mm text, the first pattern TryParseTime accepts.
                        ws.Cell(row, 4).Value = r.ClockIn?.ToString("HH:mm")  ?? "";
                        ws.Cell(row, 5).Value = r.ClockOut?.ToString("HH:mm") ?? "";
                        ws.Cell(row, 6).Value = r.BreakMinutes;
                        ws.Cell(row, 7).Value = r.Status.ToString();
                        ws.Cell(row, 8).Value = r.Notes ?? "";
                        // Calculated values are rounded to two decimals for the sheet only; the
                        // records are not changed.
                        ws.Cell(row, 9).Value  = Math.Round(r.WorkedMinutes, 2);
                        ws.Cell(row, 10).Value = Math.Round(r.LateMinutes, 2);
                        ws.Cell(row, 11).Value = Math.Round(r.EarlyLeaveMinutes, 2);
                        ws.Cell(row, 12).Value = Math.Round(r.OvertimeMinutes, 2);
                        ws.Cell(row, 13).Value = r.OvertimeStatus.ToString();
                        ws.Cell(row, 14).Value = r.IsWeekendOT ? "Yes" : "No";

                        // Data starts on odd row 7, so shading falls on rows 8, 10 and so on.
                        if (row % 2 == 0)
                            ws.Row(row).Style.Fill.BackgroundColor
                              = ClosedXML.Excel.XLColor.FromArgb(240, 245, 255);

                        row++;
                    }
                    // Column widths are fitted after every row is written so that all values are
                    // measured.
                    ws.Columns().AdjustToContents();
                    wb.SaveAs(dlg.FileName);
                }

                HandyControl.Controls.MessageBox.Show($"Exported {LogRecords.Count} record(s).",
                                "Export Complete", MessageBoxButton.OK, MessageBoxImage.Information);
            }
            catch (Exception ex)
            {
                HandyControl.Controls.MessageBox.Show($"Export failed:\n{ex.Message}",
                                "Error", MessageBoxButton.OK, MessageBoxImage.Error);
            }
        }

        // ── Import ────────────────────────────────────────────────────────

        private void ImportFromExcel()
        {
            // Reads the first worksheet, finds the header row, maps column names and checks the
            // required ones. Each data row is then matched by employee code, skipped if its stored
            // record is locked, recalculated and inserted or updated. A failure in one row is
            // logged and counted without stopping the import, while a failure opening or reading
            // the file ends it with a message; rows saved before that remain saved.
            var dlg = new Microsoft.Win32.OpenFileDialog
            {
                Title  = "Import Attendance Timesheet",
                Filter = "Excel Workbook|*.xlsx"
            };
            if (dlg.ShowDialog() != true) return;

            var confirm = HandyControl.Controls.MessageBox.Show(
                "Importing will INSERT new records and UPDATE existing unlocked records.\n" +
                "Locked records will be skipped.\n\nContinue?",
                "Confirm Import", MessageBoxButton.YesNo, MessageBoxImage.Question);
            if (confirm != MessageBoxResult.Yes) return;

            try
            {
                // "skipped" covers unknown codes, bad dates and locked records, while "errors"
                // counts rows that threw an exception.
                int inserted = 0, updated = 0, skipped = 0, errors = 0;
                var errLog = new System.Text.StringBuilder();

                using (var wb = new ClosedXML.Excel.XLWorkbook(dlg.FileName))
                {
                    var ws      = wb.Worksheets.First();
                    int headerRow = FindHeaderRow(ws);
                    // Returning here leaves the log untouched; LoadLog is only called after a
                    // complete pass over the rows.
                    if (headerRow < 0)
                    {
                        HandyControl.Controls.MessageBox.Show("Could not find header row. Column A must contain 'EmployeeCode'.",
                                        "Format Error", MessageBoxButton.OK, MessageBoxImage.Warning);
                        return;
                    }

                    var colMap   = BuildColumnMap(ws, headerRow);
                    // ClockIn must exist as a column, but an empty cell in it still imports as no
                    // clock-in time.
                    string[] req = { "EmployeeCode", "Date", "ClockIn" };
                    foreach (var c in req)
                        if (!colMap.ContainsKey(c))
                        {
                            HandyControl.Controls.MessageBox.Show($"Required column '{c}' not found.",
                                            "Format Error", MessageBoxButton.OK, MessageBoxImage.Warning);
                            return;
                        }

                    // Inactive employees are included so that older timesheets for people who have
                    // left still match.
                    var employees = _empRepo.GetAll(includeInactive: true);
                    // When the sheet reports no used rows, lastRow equals headerRow and the loop
                    // does not run.
                    int lastRow   = ws.LastRowUsed()?.RowNumber() ?? headerRow;

                    for (int r = headerRow + 1; r <= lastRow; r++)
                    {
                        var row  = ws.Row(r);
                        string code = GetCellString(row, colMap, "EmployeeCode");
                        // Rows with a blank code and rows labelled TOTALS are passed over without
                        // being counted anywhere.
                        if (string.IsNullOrWhiteSpace(code) ||
                            code.Equals("TOTALS", StringComparison.OrdinalIgnoreCase)) continue;

                        try
                        {
                            var emp = employees.FirstOrDefault(e =>
                                string.Equals(e.EmployeeCode, code, StringComparison.OrdinalIgnoreCase));
                            if (emp == null) { errLog.AppendLine($"Row {r}: '{code}' not found."); skipped++; continue; }

                            if (!TryParseDate(row, colMap, "Date", out var workDate))
                            { errLog.AppendLine($"Row {r}: invalid date."); skipped++; continue; }

                            // Unlike SaveEdit, a time that does not parse is silently stored as
                            // null here rather than reported.
                            var clockIn  = TryParseTime(GetCellString(row, colMap, "ClockIn"),   workDate);
                            var clockOut = TryParseTime(GetCellString(row, colMap, "ClockOut"),  workDate);

                            // A row updates the stored record for the same employee and work date,
                            // so a sheet with two rows for one day ends with the later row's
                            // values.
                            var existing = _attRepo.GetByEmployeeAndDate(emp.Id, workDate);
                            // Locked records are counted as skipped but get no line in the
                            // details.
                            if (existing?.IsLocked == true) { skipped++; continue; }

                            // A new record starts with only the employee and the work date, then
                            // the sheet's values are copied onto it.
                            var rec = existing ?? new AttendanceRecord { EmployeeId = emp.Id, WorkDate = workDate };
                            rec.ClockIn     = clockIn;
                            rec.ClockOut    = clockOut;
                            // A column the sheet lacks keeps the record's stored break and notes.
                            if (colMap.ContainsKey("BreakMinutes")) rec.BreakMinutes = GetCellInt(row, colMap, "BreakMinutes");
                            if (colMap.ContainsKey("Notes"))        rec.Notes        = GetCellString(row, colMap, "Notes");

                            // Status text is matched case-insensitively to the enum name; blank or
                            // unknown text leaves the current status unchanged.
                            string statusStr = GetCellString(row, colMap, "Status");
                            if (!string.IsNullOrWhiteSpace(statusStr) &&
                                Enum.TryParse<AttendanceStatus>(statusStr, true, out var status))
                                rec.Status = status;

                            var sched = _resolver.Resolve(emp);
                            AttendanceCalculator.Calculate(rec, sched, emp.GracePeriodMinutes);

                            // Which counter rises depends only on whether a stored record existed
                            // before the row was read.
                            if (existing == null) { _attRepo.Save(rec); inserted++; }
                            else { rec.Id = existing.Id; _attRepo.Save(rec); updated++; }
                        }
                        catch (Exception rowEx)
                        {
                            errLog.AppendLine($"Row {r}: {rowEx.Message}");
                            errors++;
                        }
                    }
                }

                string resultMsg = $"Import complete.\n\nInserted: {inserted}\nUpdated: {updated}\n" +
                                   $"Skipped: {skipped}\nErrors: {errors}";
                // Detail lines are appended only when some row was logged, e.g. "Row 12: 'X9' not
                // found."
                if (errLog.Length > 0) resultMsg += $"\n\nDetails:\n{errLog}";

                HandyControl.Controls.MessageBox.Show(resultMsg, "Import Result",
                                MessageBoxButton.OK,
                                errors > 0 ? MessageBoxImage.Warning : MessageBoxImage.Information);
                // Reloading shows the imported rows only if they fall inside the current filter.
                LoadLog();
            }
            catch (Exception ex)
            {
                HandyControl.Controls.MessageBox.Show($"Import failed:\n{ex.Message}",
                                "Error", MessageBoxButton.OK, MessageBoxImage.Error);
            }
        }

        /// <summary>
        /// Gives, e.g., Attendance_E01_ followed by the from and to dates as yyyyMMdd with an .xlsx
        /// extension for one employee, or Attendance_All_ followed by the same dates when no
        /// employee is chosen.
        /// </summary>
        private string BuildExportFileName()
        {
            string emp = FilterEmployee?.Id > 0 ? $"_{FilterEmployee.EmployeeCode}" : "_All";
            return $"Attendance{emp}_{FilterFrom:yyyyMMdd}_{FilterTo:yyyyMMdd}.xlsx";
        }

        /// <summary>
        /// Scans column A from row 1 up to the last used row, but no further than row 20; an empty
        /// sheet scans 10 rows. The exported header on row 6 is inside that range. Returns -1 when
        /// no cell matches.
        /// </summary>
        private static int FindHeaderRow(ClosedXML.Excel.IXLWorksheet ws)
        {
            int lastRow = Math.Min(ws.LastRowUsed()?.RowNumber() ?? 10, 20);
            for (int r = 1; r <= lastRow; r++)
                if (ws.Cell(r, 1).GetString().Trim().Equals("EmployeeCode", StringComparison.OrdinalIgnoreCase))
                    return r;
            return -1;
        }

        /// <summary>
        /// Header names map case-insensitively to column numbers; blank headers are ignored and the
        /// first of any duplicates wins, e.g. two "Notes" columns map to the leftmost one.
        /// </summary>
        private static Dictionary<string, int> BuildColumnMap(ClosedXML.Excel.IXLWorksheet ws, int hRow)
        {
            var map = new Dictionary<string, int>(StringComparer.OrdinalIgnoreCase);
            int lastCol = ws.Row(hRow).LastCellUsed()?.Address.ColumnNumber ?? 1;
            for (int c = 1; c <= lastCol; c++)
            {
                string header = ws.Cell(hRow, c).GetString().Trim();
                if (!string.IsNullOrEmpty(header) && !map.ContainsKey(header))
                    map[header] = c;
            }
            return map;
        }

        /// <summary>
        /// Used for both required and optional columns; the value is trimmed, so a cell holding
        /// only spaces reads as empty.
        /// </summary>
        private static string GetCellString(ClosedXML.Excel.IXLRow row,
            Dictionary<string, int> map, string col)
        {
            // A missing optional column reads as an empty string.
            if (!map.ContainsKey(col)) return "";
            return row.Cell(map[col]).GetString()?.Trim() ?? "";
        }

        /// <summary>
        /// Numeric cells are truncated toward zero, e.g. 30.9 gives 30. Text is parsed with
        /// int.TryParse, and anything it rejects gives 0.
        /// </summary>
        private static int GetCellInt(ClosedXML.Excel.IXLRow row,
            Dictionary<string, int> map, string col)
        {
            // A missing column gives 0.
            if (!map.ContainsKey(col)) return 0;
            var cell = row.Cell(map[col]);
            if (cell.DataType == ClosedXML.Excel.XLDataType.Number)
                return (int)cell.GetDouble();
            int.TryParse(cell.GetString(), out int v);
            return v;
        }

        /// <summary>
        /// Tries in turn a real date cell, a number read as a spreadsheet serial date, and text in
        /// the listed formats. A serial outside FromOADate's range throws, is caught, and falls
        /// through to text parsing.
        /// </summary>
        private static bool TryParseDate(ClosedXML.Excel.IXLRow row,
            Dictionary<string, int> map, string col, out DateTime result)
        {
            result = default;
            if (!map.ContainsKey(col)) return false;
            var cell = row.Cell(map[col]);
            if (cell.DataType == ClosedXML.Excel.XLDataType.DateTime)
            { result = cell.GetDateTime().Date; return true; }
            if (cell.DataType == ClosedXML.Excel.XLDataType.Number)
            {
                try { result = DateTime.FromOADate(cell.GetDouble()).Date; return true; }
                catch { }
            }
            // Day-first formats are listed before month-first, so text like 03/04/yyyy is read as
            // day 3 of month 4.
            string[] fmts = { "yyyy-MM-dd", "dd/MM/yyyy", "MM/dd/yyyy", "dd-MM-yyyy", "yyyy/MM/dd" };
            return DateTime.TryParseExact(cell.GetString().Trim(), fmts,
                System.Globalization.CultureInfo.InvariantCulture,
                System.Globalization.DateTimeStyles.None, out result);
        }

        /// <summary>
        /// The result is always on workDate's date, so a time never moves into the next day. The
        /// TimeSpan patterns take 24-hour text like "17:30", and the DateTime formats add 12-hour
        /// text with AM or PM and seconds.
        /// </summary>
        private static DateTime? TryParseTime(string s, DateTime workDate)
        {
            if (string.IsNullOrWhiteSpace(s)) return null;
            // Try TimeSpan first (stored as HH:mm from export)
            if (TimeSpan.TryParseExact(s, @"hh\:mm", null, out var ts))
                return workDate.Date + ts;
            if (TimeSpan.TryParseExact(s, @"h\:mm", null, out ts))
                return workDate.Date + ts;
            // Try DateTime formats
            string[] fmts = { "HH:mm", "H:mm", "hh:mm tt", "h:mm tt", "HH:mm:ss", "H:mm:ss" };
            // A time parsed as a DateTime carries a date part that is discarded; only TimeOfDay is
            // added to the work date, e.g. "5:30 PM" gives that day at 17:30.
            if (DateTime.TryParseExact(s, fmts,
                System.Globalization.CultureInfo.InvariantCulture,
                System.Globalization.DateTimeStyles.None, out var dt))
                return workDate.Date + dt.TimeOfDay;
            return null;
        }
    }
}
