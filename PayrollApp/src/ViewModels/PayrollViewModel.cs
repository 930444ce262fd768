/*
 * Drives the payroll screen: it lists payroll periods, shows the chosen period's entries with
 * gross and net totals, and runs admin-gated commands that create, rename, delete, lock and
 * generate periods, plus a command that saves a pay slip PDF. SelectedPeriod is the hub, because
 * every assignment to it reloads Entries and the totals. LoadData, CreatePeriod, DeletePeriod and
 * ConfirmRename all refresh the grid that way. Generation computes one entry per employee through
 * SalaryCalculator and upserts it under the period. Locking marks the period, and the attendance
 * in its date range, as locked, which disables the editing commands.
 */
using PayrollApp.Data;
using PayrollApp.Helpers;
using PayrollApp.Logic;
using PayrollApp.Models;
using System;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using System.Diagnostics;

namespace PayrollApp.ViewModels
{
    public class PayrollViewModel : BaseViewModel, IActivatable
    {
        /// <summary>
        /// These three repositories are built by field initializers, which run before the
        /// constructor body; the other five dependencies arrive through the constructor.
        /// </summary>
        private readonly LeaveRepository _leaveRepo = new LeaveRepository();
        private readonly CompensationRepository _compRepo = new CompensationRepository();
        private readonly StatutorySchemeRepository _schemeRepo = new StatutorySchemeRepository();
        private readonly PayrollRepository _payRepo;
        private readonly AttendanceRepository _attRepo;
        private readonly EmployeeRepository _empRepo;
        private readonly ScheduleRepository _schedRepo;
        private readonly ScheduleResolver _resolver;

        public ObservableCollection<PayrollPeriod> Periods { get; } = new();
        public ObservableCollection<PayrollEntry> Entries { get; } = new();

        private PayrollEntry _selectedEntry;
        public PayrollEntry SelectedEntry
        {
            get => _selectedEntry;
            // CanPrintSlip is computed rather than stored, so its change event is raised here by
            // hand whenever the entry changes.
            set { SetField(ref _selectedEntry, value); OnPropertyChanged(nameof(CanPrintSlip)); }
        }

        public bool CanPrintSlip => SelectedEntry != null && SelectedPeriod != null;

        private PayrollPeriod _selectedPeriod;
        public PayrollPeriod SelectedPeriod
        {
            get => _selectedPeriod;
            // Every assignment, including the same period again or null, clears and reloads
            // Entries and the totals through LoadEntries. It then raises the two lock-derived
            // flags so bindings and command checks read them again.
            set { SetField(ref _selectedPeriod, value); LoadEntries(); OnPropertyChanged(nameof(SelectedPeriodIsLocked)); OnPropertyChanged(nameof(CanEditSelected)); }
        }

        public bool SelectedPeriodIsLocked => SelectedPeriod?.IsLocked ?? false;
        /// <summary>
        /// This is false with no selection. SelectedPeriodIsLocked is also false then, so the two
        /// flags are not simple opposites.
        /// </summary>
        public bool CanEditSelected => SelectedPeriod != null && !SelectedPeriod.IsLocked;

        // ── New period form ──────────────────────────────────────────────
        private string _newPeriodName;
        /// <summary>
        /// The form starts on the first day of the current month and ends today. The cycle falls
        /// back to Monthly when the settings object, or its default cycle, is null.
        /// </summary>
        private DateTime _newStart = new DateTime(DateTime.Today.Year, DateTime.Today.Month, 1);
        private DateTime _newEnd = DateTime.Today;
        private PayCycle _newCycle = AppSession.Settings?.DefaultPayCycle ?? PayCycle.Monthly;

        /// <summary>When blank, a default name from start date is used.</summary>
        public string NewPeriodName { get => _newPeriodName; set => SetField(ref _newPeriodName, value); }
        public DateTime NewStart { get => _newStart; set => SetField(ref _newStart, value); }
        public DateTime NewEnd { get => _newEnd; set => SetField(ref _newEnd, value); }
        public PayCycle NewCycle { get => _newCycle; set => SetField(ref _newCycle, value); }

        // ── Rename ───────────────────────────────────────────────────────
        private bool _isRenaming;
        private string _renameText;

        /// <summary>
        /// This flag is set to true only by StartRename and cleared by ConfirmRename or
        /// CancelRename; RenameText holds the edited name until it is confirmed.
        /// </summary>
        public bool IsRenaming { get => _isRenaming; set => SetField(ref _isRenaming, value); }
        public string RenameText { get => _renameText; set => SetField(ref _renameText, value); }

        // ── Totals ───────────────────────────────────────────────────────
        private decimal _totalNetPay;
        private decimal _totalGross;
        /// <summary>
        /// LoadEntries recomputes both totals from the loaded entries, and every selection change
        /// resets them to zero first.
        /// </summary>
        public decimal TotalNetPay { get => _totalNetPay; set => SetField(ref _totalNetPay, value); }
        public decimal TotalGross { get => _totalGross; set => SetField(ref _totalGross, value); }

        public RelayCommand CreatePeriodCommand { get; }
        public RelayCommand GenerateCommand { get; }
        public RelayCommand LockPeriodCommand { get; }
        public RelayCommand StartRenameCommand { get; }
        public RelayCommand ConfirmRenameCommand { get; }
        public RelayCommand CancelRenameCommand { get; }
        public RelayCommand DeletePeriodCommand { get; }
        public RelayCommand PrintPaySlipCommand { get; }

        public PayrollViewModel(PayrollRepository payRepo, AttendanceRepository attRepo,
            EmployeeRepository empRepo, ScheduleRepository schedRepo, ScheduleResolver resolver)
        {
            _payRepo = payRepo; _attRepo = attRepo; _empRepo = empRepo;
            _schedRepo = schedRepo; _resolver = resolver;

            // Create, generate, lock, start-rename and delete all require AppSession.IsAdmin.
            // Generate and lock also need an unlocked selected period, which rename and delete
            // reach through CanEditSelected.
            CreatePeriodCommand = new RelayCommand(CreatePeriod, () => AppSession.IsAdmin);
            GenerateCommand = new RelayCommand(GeneratePayroll, () => AppSession.IsAdmin && SelectedPeriod != null && !SelectedPeriodIsLocked);
            LockPeriodCommand = new RelayCommand(LockPeriod, () => AppSession.IsAdmin && SelectedPeriod != null && !SelectedPeriodIsLocked);
            StartRenameCommand = new RelayCommand(StartRename, () => AppSession.IsAdmin && CanEditSelected);
            // This has no admin check of its own. It depends on IsRenaming, which only StartRename
            // sets, and StartRename is admin-only. The selection may have moved since, so the
            // period it would rename must still be unlocked.
            ConfirmRenameCommand = new RelayCommand(ConfirmRename, () => IsRenaming && CanEditSelected && !string.IsNullOrWhiteSpace(RenameText));
            // Cancel has no condition, so leaving rename mode is always possible.
            CancelRenameCommand = new RelayCommand(CancelRename);
            DeletePeriodCommand = new RelayCommand(DeletePeriod, () => AppSession.IsAdmin && CanEditSelected);
            // Printing needs no admin role, only a selected entry and a selected period, and it
            // stays available on locked periods.
            PrintPaySlipCommand = new RelayCommand(PrintPaySlip, () => CanPrintSlip);
        }

        /// <summary>
        /// Each activation rebuilds the period list from the repository, so changes made elsewhere
        /// appear when the screen is shown again.
        /// </summary>
        public void OnActivated() => LoadData();

        private void LoadData()
        {
            Periods.Clear();
            foreach (var p in _payRepo.GetAllPeriods()) Periods.Add(p);
            // Assigning the first period loads its entries. With no periods this is null, which
            // leaves Entries empty and both totals at zero.
            SelectedPeriod = Periods.FirstOrDefault();
        }

        private void LoadEntries()
        {
            Entries.Clear();
            // Clearing and zeroing come before the null check, so deselecting never leaves the
            // previous period's rows or totals on screen.
            TotalNetPay = 0; TotalGross = 0;
            if (SelectedPeriod == null) return;
            var entries = _payRepo.GetEntriesByPeriod(SelectedPeriod.Id);
            foreach (var e in entries) Entries.Add(e);
            // Example: two entries with gross 1000 and 1500 and net 900 and 1300 give TotalGross
            // 2500 and TotalNetPay 2200.
            TotalGross = entries.Sum(e => e.GrossPay);
            TotalNetPay = entries.Sum(e => e.NetPay);
        }

        private void CreatePeriod()
        {
            // A blank name is replaced by NewStart formatted as the full month name and four-digit
            // year. It is written back to the property, then cleared below after saving.
            if (string.IsNullOrWhiteSpace(NewPeriodName))
                NewPeriodName = $"{NewStart:MMMM yyyy}";

            var period = new PayrollPeriod
            {
                Name = NewPeriodName,
                StartDate = NewStart,
                EndDate = NewEnd,
                Cycle = NewCycle
            };
            // The repository returns the new Id. It must be set before the period is selected,
            // because LoadEntries queries entries by that Id.
            period.Id = _payRepo.InsertPeriod(period);
            Periods.Insert(0, period);   // add at top
            SelectedPeriod = period;
            NewPeriodName = string.Empty;  // clear for next entry
            HandyControl.Controls.MessageBox.Show($"Period '{period.Name}' created.", "Created",
                MessageBoxButton.OK, MessageBoxImage.Information);
        }

        private void StartRename()
        {
            if (SelectedPeriod == null) return;
            RenameText = SelectedPeriod.Name;
            IsRenaming = true;
        }

        private void ConfirmRename()
        {
            if (SelectedPeriod == null || string.IsNullOrWhiteSpace(RenameText)) return;
            // The repository and the in-memory period both receive the trimmed text, so
            // surrounding spaces are never stored.
            var newName = RenameText.Trim();

            _payRepo.UpdatePeriodName(SelectedPeriod.Id, newName);
            SelectedPeriod.Name = newName;

            // Force combo refresh
            int idx = Periods.IndexOf(SelectedPeriod);
            if (idx >= 0)
            {
                // Removing and re-inserting at the same index raises collection change events, so
                // the bound list redraws the new name. Reassigning SelectedPeriod also reloads its
                // entries.
                Periods.RemoveAt(idx);
                Periods.Insert(idx, SelectedPeriod);
                SelectedPeriod = Periods[idx];
            }

            // LoadData then reads every period again and selects the first one. After a rename the
            // selection therefore moves to the top of the list.
            LoadData();
            IsRenaming = false;
            HandyControl.Controls.MessageBox.Show($"Period renamed to '{newName}'.", "Renamed", MessageBoxButton.OK, MessageBoxImage.Information);
        }

        private void CancelRename() => IsRenaming = false;

        private void DeletePeriod()
        {
            if (SelectedPeriod == null) return;
            var confirm = HandyControl.Controls.MessageBox.Show(
                $"Delete period '{SelectedPeriod.Name}'?\n\nAll payroll entries for this period will also be deleted.",
                "Confirm Delete", MessageBoxButton.YesNo, MessageBoxImage.Warning);
            // Any answer but Yes, including closing the box, cancels without changes.
            if (confirm != MessageBoxResult.Yes) return;

            // The Id is kept in a local so the repository delete does not read SelectedPeriod
            // after the period has left the collection the view selects from.
            int deletedId = SelectedPeriod.Id;
            Periods.Remove(SelectedPeriod);
            _payRepo.DeletePeriod(deletedId);
            // The next selection is the first remaining period, or null when none remain, which
            // clears the entries and totals.
            SelectedPeriod = Periods.FirstOrDefault();
            HandyControl.Controls.MessageBox.Show("Period deleted.", "Deleted", MessageBoxButton.OK, MessageBoxImage.Information);
        }

        private void GeneratePayroll()
        {
            if (SelectedPeriod == null) return;

            // When the activation flag is false, the activation window opens modally and the
            // method returns without generating. It also returns after that window closes.
            if (!Activation.CheckLicense.isActivated)
            {
                var windows = new Activation.ActivationWindow();
                windows.ShowDialog();
                return;
            }

            var confirm = HandyControl.Controls.MessageBox.Show(
                $"Generate payroll for '{SelectedPeriod.Name}'?\n" +
                $"Cycle: {SelectedPeriod.Cycle}   " +
                $"({SelectedPeriod.StartDate:MMM dd} – {SelectedPeriod.EndDate:MMM dd, yyyy})\n" +
                "Existing entries for this period will be overwritten.",
                "Confirm Generate", MessageBoxButton.YesNo, MessageBoxImage.Question);
            if (confirm != MessageBoxResult.Yes) return;

            // The period is held in a local so every employee, and the final message, use the same
            // period object.
            var period = SelectedPeriod;
            // Inactive employees are included (includeInactive: true), so each one gets an entry for
            // every period generated.
            var employees = _empRepo.GetAll(includeInactive: true);
            // This counts every employee processed, inactive ones included.
            int generated = 0;

            foreach (var emp in employees)
            {
                // The resolved schedule decides which weekdays count as workdays, both for the
                // absence fill and for the leave count.
                var sched = _resolver.Resolve(emp);
                var records = _attRepo.GetByEmployee(emp.Id, period.StartDate, period.EndDate);

                // Fill in absent records for scheduled workdays with no attendance
                for (var d = period.StartDate; d <= period.EndDate; d = d.AddDays(1))
                {
                    // The loop runs from StartDate through EndDate inclusive. Example: a seven-day
                    // period on a Monday-to-Friday schedule, with records on three weekdays, gets
                    // two Absent records added. They go into the list handed to the calculator,
                    // and this method does not store them itself.
                    if (!sched.IsWorkDay(d.DayOfWeek)) continue;
                    // Matching uses only the date part, so a record at any time on that day stops
                    // an Absent record being added.
                    if (records.Any(r => r.WorkDate.Date == d.Date)) continue;
                    records.Add(new AttendanceRecord { EmployeeId = emp.Id, WorkDate = d, Status = AttendanceStatus.Absent });
                }

                // Count approved paid leave days that fall within this payroll period: each leave
                // counts its scheduled days inside the period, so one that runs past either end is
                // not counted in full.
                var approvedLeaves = _leaveRepo.GetByEmployee(emp.Id)
                    .Where(l => l.IsPaid
                             && l.Status == LeaveStatus.Approved
                             && l.StartDate.Date <= period.EndDate.Date
                             && l.EndDate.Date >= period.StartDate.Date)
                    .Sum(l => SalaryCalculator.CountScheduledWorkdays(sched,
                        l.StartDate > period.StartDate ? l.StartDate : period.StartDate,
                        l.EndDate   < period.EndDate   ? l.EndDate   : period.EndDate));

                // approvedLeaves is a count of scheduled workdays. Example: a paid leave running
                // from three days before the period to its second day is clipped to the period's
                // first two days, and only those that are workdays are added.
                var entry = SalaryCalculator.CalculatePayrollEntry(emp, sched, records, AppSession.Settings, period, approvedLeaves);

                // Apply employee compensations as fixed allowances and deductions
                entry.TotalAllowances = _compRepo.GetTotalAllowances(emp.Id);
                // These two totals come from the employee's current compensation records. They are
                // assigned after the calculator returns, so they replace any value it set.
                entry.TotalDeductionsFixed = _compRepo.GetTotalDeductions(emp.Id);

                entry.PayrollPeriodId = period.Id;
                // Each entry is written as soon as it is computed, so an exception part way
                // through leaves the earlier employees' entries already stored.
                _payRepo.UpsertEntry(entry);
                generated++;
            }

            LoadEntries();
            HandyControl.Controls.MessageBox.Show(
                $"Payroll generated for {generated} employee(s).\n\n" +
                $"Cycle: {period.Cycle}  |  Period workdays: " +
                $"{SalaryCalculator.CountScheduledWorkdays(null, period.StartDate, period.EndDate)}",
                "Done", MessageBoxButton.OK, MessageBoxImage.Information);
        }

        private void PrintPaySlip()
        {
            if (SelectedEntry == null || SelectedPeriod == null) return;

            // Both file-name parts turn spaces into underscores, and the period name also turns
            // slashes into hyphens, e.g. "Pay Run 1/2" becomes "Pay_Run_1-2". A null name falls
            // back to "Employee" or "Period".
            string empName = SelectedEntry.Employee?.FullName?.Replace(" ", "_") ?? "Employee";
            string periodName = SelectedPeriod.Name?.Replace(" ", "_").Replace("/", "-") ?? "Period";

            var saveDialog = new Microsoft.Win32.SaveFileDialog
            {
                Title = "Save Pay Slip",
                Filter = "PDF File|*.pdf",
                FileName = $"PaySlip_{empName}_{periodName}.pdf"
            };

            // ShowDialog returns a nullable bool, so both false (cancel) and null end the method.
            if (saveDialog.ShowDialog() != true) return;

            try
            {
                // Load employee-specific compensations and global schemes
                var comps = _compRepo.GetByEmployee(SelectedEntry.EmployeeId);
                var schemes = _schemeRepo.GetAll(activeOnly: true);

                Reports.PaySlipGenerator.Generate(saveDialog.FileName, SelectedEntry, SelectedPeriod, AppSession.Settings, comps, schemes);

                var result = HandyControl.Controls.MessageBox.Show(
                    $"Pay slip saved to:\n{saveDialog.FileName}\n\nOpen it now?",
                    "Pay Slip Generated", MessageBoxButton.YesNo, MessageBoxImage.Information);

                if (result == MessageBoxResult.Yes)
                {
                    // UseShellExecute opens the PDF with whatever program the system associates
                    // with .pdf files.
                    Process.Start(new ProcessStartInfo(saveDialog.FileName) { UseShellExecute = true });
                }
            }
            catch (Exception ex)
            {
                HandyControl.Controls.MessageBox.Show($"Failed to generate pay slip:\n\n{ex.Message}", "Error",
                    MessageBoxButton.OK, MessageBoxImage.Error);
            }
        }

        private void LockPeriod()
        {
            if (SelectedPeriod == null) return;
            var confirm = HandyControl.Controls.MessageBox.Show(
                "Lock this payroll period?\n\nNo further edits will be allowed.",
                "Confirm Lock", MessageBoxButton.YesNo, MessageBoxImage.Warning);
            if (confirm != MessageBoxResult.Yes) return;

            // The locking user's full name is recorded, or "admin" when there is no current user
            // or name. Attendance is locked by the period's date range, not per employee.
            _payRepo.LockPeriod(SelectedPeriod.Id, AppSession.CurrentUser?.FullName ?? "admin");
            _attRepo.LockByPeriod(SelectedPeriod.StartDate, SelectedPeriod.EndDate);
            // The period is not reloaded and its setter is not called. So the in-memory flag is
            // set by hand and both derived flags are raised, which makes the edit commands read
            // them again.
            SelectedPeriod.IsLocked = true;
            OnPropertyChanged(nameof(SelectedPeriodIsLocked));
            OnPropertyChanged(nameof(CanEditSelected));
            HandyControl.Controls.MessageBox.Show("Period locked.", "Locked", MessageBoxButton.OK, MessageBoxImage.Information);
        }
    }
}
