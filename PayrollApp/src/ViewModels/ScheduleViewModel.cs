/*
 * Backs the work-schedule page: a list of schedules and an edit form holding one schedule's days,
 * shift times, break and default flag. OnActivated loads the list; choosing Selected copies that
 * schedule into the form through LoadForm, and SaveSchedule copies the form back before inserting
 * or updating it. DailyHoursPreview is worked out from the form fields and is re-raised whenever
 * any other property changes. Commands that change data are gated by admin rights.
 */
using System;
using System.Collections.ObjectModel;
using PayrollApp.Data;
using PayrollApp.Helpers;
using PayrollApp.Models;
using System.Windows;
using PayrollApp.Views;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Threading;


namespace PayrollApp.ViewModels
{
    public class ScheduleViewModel : BaseViewModel, IActivatable
    {
        private readonly ScheduleRepository _schedRepo;
        private readonly EmployeeRepository _empRepo;

        public ObservableCollection<WorkSchedule> Schedules { get; } = new();
        public RelayCommand NewCommand { get; }
        public RelayCommand SaveCommand { get; }
        public RelayCommand DeleteCommand { get; }
        public RelayCommand CancelCommand { get; }

        /// <summary>
        /// Also written directly by NewSchedule and DeleteSchedule after the setter has already run
        /// with null.
        /// </summary>
        private WorkSchedule? _selected;
        public WorkSchedule? Selected
        {
            get => _selected;
            set { SetField(ref _selected, value); LoadForm(); }
        }

        // ── Form fields ───────────────────────────────────────────────────────────
        private string _name; public string Name { get => _name; set => SetField(ref _name, value); }
        private string _desc; public string Desc { get => _desc; set => SetField(ref _desc, value); }
        /// <summary>
        /// One flag per weekday, copied to and from the schedule's WorksMonday to WorksSunday.
        /// </summary>
        private bool _mon, _tue, _wed, _thu, _fri, _sat, _sun;
        public bool Mon { get => _mon; set => SetField(ref _mon, value); }
        public bool Tue { get => _tue; set => SetField(ref _tue, value); }
        public bool Wed { get => _wed; set => SetField(ref _wed, value); }
        public bool Thu { get => _thu; set => SetField(ref _thu, value); }
        public bool Fri { get => _fri; set => SetField(ref _fri, value); }
        public bool Sat { get => _sat; set => SetField(ref _sat, value); }
        public bool Sun { get => _sun; set => SetField(ref _sun, value); }

        private ShiftType _shiftType;
        public ShiftType ShiftType
        {
            get => _shiftType;
            // IsDoubleShift depends only on ShiftType, so its change is raised here alongside it.
            set { SetField(ref _shiftType, value); OnPropertyChanged(nameof(IsDoubleShift)); }
        }
        public bool IsDoubleShift => ShiftType == ShiftType.DoubleShift;

        /// <summary>
        /// Second-shift times are kept and saved for every schedule but counted only for a double
        /// shift.
        /// </summary>
        private TimeSpan _s1Start, _s1End, _s2Start, _s2End;
        public TimeSpan S1Start { get => _s1Start; set => SetField(ref _s1Start, value); }
        public TimeSpan S1End { get => _s1End; set => SetField(ref _s1End, value); }
        public TimeSpan S2Start { get => _s2Start; set => SetField(ref _s2Start, value); }
        public TimeSpan S2End { get => _s2End; set => SetField(ref _s2End, value); }

        private int _breakMins; public int BreakMins { get => _breakMins; set => SetField(ref _breakMins, value); }
        private bool _isDefault; public bool IsDefault { get => _isDefault; set => SetField(ref _isDefault, value); }
        private bool _isEditing; public bool IsEditing { get => _isEditing; set => SetField(ref _isEditing, value); }

        // Computed preview
        public string DailyHoursPreview
        {
            get
            {
                // Example: 09:00–17:00 is 480 minutes; less a 60-minute break that is 420, shown
                // as "7.00 hrs / day expected". A double shift adding 16:00–19:00 gives 480 + 180
                // − 60 = 600, shown as "10.00".
                double minutes = (S1End - S1Start).TotalMinutes;
                if (ShiftType == ShiftType.DoubleShift)
                    minutes += (S2End - S2Start).TotalMinutes;
                // An end time before its start gives a negative span; any total at or below zero
                // after the break shows as 0.00.
                minutes = Math.Max(0, minutes - BreakMins);
                return $"{minutes / 60.0:F2} hrs / day expected";
            }
        }

        public ScheduleViewModel(ScheduleRepository schedRepo, EmployeeRepository empRepo)
        {
            _schedRepo = schedRepo;
            _empRepo = empRepo;
            NewCommand = new RelayCommand(NewSchedule, () => AppSession.IsAdmin);
            SaveCommand = new RelayCommand(SaveSchedule, () => AppSession.IsAdmin && IsEditing);
            DeleteCommand = new RelayCommand(DeleteSchedule, () => AppSession.IsAdmin && Selected != null);
            CancelCommand = new RelayCommand(Cancel, null);
            // The preview is worked out from the form fields, so it is re-raised whenever one changes.
            PropertyChanged += (s, e) => { if (e.PropertyName != nameof(DailyHoursPreview)) OnPropertyChanged(nameof(DailyHoursPreview)); };
        }

        public void OnActivated() => LoadData();

        private void LoadData()
        {
            Schedules.Clear();
            foreach (var s in _schedRepo.GetAll()) Schedules.Add(s);
        }

        private void NewSchedule()
        {
            // Setting Selected to null runs LoadForm, which clears the form; editing is then
            // turned on so Save becomes available.
            Selected = null;
            _selected = null;
            ClearForm();
            IsEditing = true;
            ClearForm();
        }

        private void SaveSchedule()
        {
            if (string.IsNullOrWhiteSpace(Name))
            { HandyControl.Controls.MessageBox.Show("Schedule name is required.", "Validation", MessageBoxButton.OK, MessageBoxImage.Warning); return; }

            // An existing schedule is edited in place; one with Id 0 is treated as new.
            var ws = Selected ?? new WorkSchedule();
            ws.Name = Name; ws.Description = Desc;
            ws.WorksMonday = Mon; ws.WorksTuesday = Tue; ws.WorksWednesday = Wed;
            ws.WorksThursday = Thu; ws.WorksFriday = Fri; ws.WorksSaturday = Sat; ws.WorksSunday = Sun;
            ws.ShiftType = ShiftType;
            ws.Shift1Start = S1Start; ws.Shift1End = S1End;
            ws.Shift2Start = S2Start; ws.Shift2End = S2End;
            ws.BreakMinutes = BreakMins; ws.IsDefault = IsDefault;

            if (ws.Id == 0)
            {
                // The Id returned by the insert is stored so a later save of the same object
                // updates it rather than inserting again.
                ws.Id = _schedRepo.Insert(ws);
                Schedules.Add(ws);
            }
            else
            {
                _schedRepo.Update(ws);
                // After an update the whole list is reloaded from the repository.
                LoadData();
            }
            // Setting Selected runs LoadForm, which turns editing on, so IsEditing is turned off
            // only after it.
            Selected = ws;
            IsEditing = false;
            HandyControl.Controls.MessageBox.Show("Schedule saved.", "Saved", MessageBoxButton.OK, MessageBoxImage.Information);
        }

        private void DeleteSchedule()
        {
            if (Selected == null) return;
            if (HandyControl.Controls.MessageBox.Show(
                $"Delete schedule '{Selected.Name}'?", "Confirm",
                MessageBoxButton.YesNo, MessageBoxImage.Question) != MessageBoxResult.Yes) return;

            // The schedule is removed from the repository and from the list before the selection
            // is cleared.
            _schedRepo.Delete(Selected.Id);
            Schedules.Remove(Selected);
            // Clearing the selection runs LoadForm with null, which resets the form fields.
            Selected = null;
            _selected = null;
        }

        // LoadForm turns editing on for a selected schedule, so editing is turned off after it.
        private void Cancel() { LoadForm(); IsEditing = false; }

        private void LoadForm()
        {
            // With no selection the form is reset; IsEditing is left as it is.
            if (_selected == null) { ClearForm(); return; }
            Name = _selected.Name; Desc = _selected.Description;
            Mon = _selected.WorksMonday; Tue = _selected.WorksTuesday; Wed = _selected.WorksWednesday;
            Thu = _selected.WorksThursday; Fri = _selected.WorksFriday; Sat = _selected.WorksSaturday; Sun = _selected.WorksSunday;
            ShiftType = _selected.ShiftType;
            S1Start = _selected.Shift1Start; S1End = _selected.Shift1End;
            S2Start = _selected.Shift2Start; S2End = _selected.Shift2End;
            BreakMins = _selected.BreakMinutes; IsDefault = _selected.IsDefault;
            // Any selected schedule is immediately editable, which enables Save for admins.
            IsEditing = true;
            OnPropertyChanged(nameof(DailyHoursPreview));
        }

        private void ClearForm()
        {
            Name = ""; Desc = "";
            // A new schedule starts as Monday to Friday, 09:00–17:00 with a 60-minute break, which
            // previews as 7.00 hours; the 16:00–19:00 second shift is pre-filled but counted only
            // if a double shift is chosen.
            Mon = Tue = Wed = Thu = Fri = true; Sat = Sun = false;
            ShiftType = ShiftType.SingleShift;
            S1Start = new TimeSpan(9, 0, 0); S1End = new TimeSpan(17, 0, 0);
            S2Start = new TimeSpan(16, 0, 0); S2End = new TimeSpan(19, 0, 0);
            BreakMins = 60; IsDefault = false;
        }
    }
}
