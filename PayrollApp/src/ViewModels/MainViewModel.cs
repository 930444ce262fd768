/*
 * Acts as the application shell. It creates one instance of each repository and passes the same
 * instances to the page view models, so every page works through shared objects. A single
 * ScheduleResolver built on the shared schedule repository serves attendance, payroll, reports and
 * leave. Navigation commands swap CurrentPage and its title, and call OnActivated on pages that
 * implement IActivatable, so those pages reload on each visit. Logout clears the session user and
 * replaces the main window with a new login window.
 */
using PayrollApp.Data;
using PayrollApp.Helpers;
using PayrollApp.Logic;
using System;

namespace PayrollApp.ViewModels
{
    public class MainViewModel : BaseViewModel
    {
        /// <summary>
        /// Created once per MainViewModel, and every page built in the constructor shares these
        /// instances.
        /// </summary>
        private readonly EmployeeRepository    _empRepo   = new();
        private readonly ScheduleRepository    _schedRepo = new();
        private readonly AttendanceRepository  _attRepo   = new();
        private readonly PayrollRepository     _payRepo   = new();
        private readonly SettingsRepository    _settRepo  = new();
        private readonly LeaveRepository       _leaveRepo = new();
        private readonly CompensationRepository _compRepo = new();
        private readonly SalaryCertificateRepository _certRepo = new();

        public EmployeeViewModel    EmployeeVM    { get; }
        public AttendanceViewModel  AttendanceVM  { get; }
        public ScheduleViewModel    ScheduleVM    { get; }
        public PayrollViewModel     PayrollVM     { get; }
        public ReportsViewModel     ReportsVM     { get; }
        public SettingsViewModel    SettingsVM    { get; }
        public LeaveViewModel       LeaveVM       { get; }
        public ProfileViewModel     ProfileVM     { get; }

        private BaseViewModel _currentPage;
        public  BaseViewModel  CurrentPage { get => _currentPage; set => SetField(ref _currentPage, value); }

        private string _currentPageName = "Dashboard";
        public  string  CurrentPageName { get => _currentPageName; set => SetField(ref _currentPageName, value); }

        /// <summary>
        /// Uses the current culture's names: full weekday, full month, two-digit day and four-digit
        /// year.
        /// </summary>
        public string TodayDateString => DateTime.Today.ToString("dddd, MMMM dd yyyy");
        /// <summary>
        /// Both fall back to fixed text when the session holds no settings or no user.
        /// </summary>
        public string CompanyName     => AppSession.Settings?.CompanyName ?? "PayrollApp";
        public string CurrentUserName => AppSession.CurrentUser?.FullName ?? "Admin";

        // ── Role flags ────────────────────────────────────────────
        public bool IsAdmin           => AppSession.IsAdmin;
        public bool IsAdminOrTimekeeper => AppSession.IsAdminOrTimekeeper;
        public bool IsEmployee        => AppSession.IsEmployee;
        /// <summary>
        /// Admin is tested before Timekeeper, so a user matching both is labelled Administrator.
        /// Anyone matching neither is labelled Employee.
        /// </summary>
        public string CurrentUserRoleLabel => AppSession.IsAdmin ? "Administrator"
                                            : AppSession.IsTimekeeper ? "Timekeeper"
                                            : "Employee";

        public RelayCommand NavDashboardCommand  { get; }
        public RelayCommand NavProfileCommand    { get; }
        public RelayCommand NavEmployeesCommand  { get; }
        public RelayCommand NavAttendanceCommand { get; }
        public RelayCommand NavSchedulesCommand  { get; }
        public RelayCommand NavPayrollCommand    { get; }
        public RelayCommand NavReportsCommand    { get; }
        public RelayCommand NavLeaveCommand      { get; }
        public RelayCommand NavSettingsCommand   { get; }
        public RelayCommand LogoutCommand        { get; }

        public MainViewModel()
        {
            // Load settings into session for convenience
            AppSession.Settings = _settRepo.Load();

            // Settings were just reloaded into the session, replacing any copy from login, before
            // any page is built. This one resolver is shared by the four pages that count schedule
            // days.
            var resolver = new ScheduleResolver(_schedRepo);

            EmployeeVM    = new EmployeeViewModel(_empRepo, _schedRepo);
            AttendanceVM  = new AttendanceViewModel(_attRepo, _empRepo, _schedRepo, resolver);
            ScheduleVM    = new ScheduleViewModel(_schedRepo, _empRepo);
            PayrollVM     = new PayrollViewModel(_payRepo, _attRepo, _empRepo, _schedRepo, resolver);
            ReportsVM     = new ReportsViewModel(_attRepo, _empRepo, _payRepo, _schedRepo, resolver);
            SettingsVM    = new SettingsViewModel(_settRepo);
            LeaveVM        = new LeaveViewModel(_leaveRepo, _empRepo, _schedRepo, resolver);
            ProfileVM      = new ProfileViewModel(_empRepo, _compRepo, _certRepo);

            // The dashboard has no page view model, so CurrentPage becomes null and no activation
            // runs.
            NavDashboardCommand  = new RelayCommand(() => NavigateTo(null,      "Dashboard"));
            NavProfileCommand    = new RelayCommand(() => NavigateTo(ProfileVM, "My Profile"));
            NavEmployeesCommand  = new RelayCommand(() => NavigateTo(EmployeeVM,   "Employees"));
            NavAttendanceCommand = new RelayCommand(() => NavigateTo(AttendanceVM, "Attendance"));
            NavSchedulesCommand  = new RelayCommand(() => NavigateTo(ScheduleVM,   "Schedules"));
            NavPayrollCommand    = new RelayCommand(() => NavigateTo(PayrollVM,    "Payroll"));
            NavReportsCommand    = new RelayCommand(() => NavigateTo(ReportsVM,    "Reports"));
            NavLeaveCommand      = new RelayCommand(() => NavigateTo(LeaveVM,      "Leave Management"));
            NavSettingsCommand   = new RelayCommand(() => NavigateTo(SettingsVM,   "Settings"));
            LogoutCommand        = new RelayCommand(Logout);
        }

        /// <summary>
        /// The page and its name change before activation, so the page's reload runs after the view
        /// has switched to it. Pages without IActivatable are not reloaded here and keep their
        /// state between visits.
        /// </summary>
        private void NavigateTo(BaseViewModel vm, string name)
        {
            CurrentPage     = vm;
            CurrentPageName = name;
            (vm as IActivatable)?.OnActivated();
        }

        private void Logout()
        {
            // Only the user is cleared, and AppSession.Settings stays as it was loaded.
            AppSession.CurrentUser = null;
            var login = new Views.LoginWindow();
            // The login window is shown before the old main window closes, so a window stays open
            // throughout. Reassigning MainWindow afterwards makes later owner lookups, such as the
            // reject-reason dialog's, point to the login window.
            login.Show();
            System.Windows.Application.Current.MainWindow.Close();
            System.Windows.Application.Current.MainWindow = login;
        }
    }
}
