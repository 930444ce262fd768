/*
 * Backs the settings screen for company-wide payroll defaults and statutory schemes. Each time the
 * screen is activated, LoadData copies a stored settings record into bindable properties and
 * reloads the schemes. Save builds a new AppSettings from those properties, stores it and replaces
 * AppSession.Settings, so the running session uses the new values. Schemes are edited in an
 * in-memory list: AddScheme appends to it, and SaveSchemes inserts new entries and updates
 * existing ones. All four commands are enabled only while AppSession.IsAdmin is true.
 */
using System.Collections.Generic;
using PayrollApp.Helpers;

namespace PayrollApp.ViewModels
{
    public class SettingsViewModel : BaseViewModel, IActivatable
    {
        /// <summary>
        /// The settings repository is supplied by the constructor, and the other repositories are
        /// created here.
        /// </summary>
        private readonly Data.SettingsRepository _settRepo;
        private readonly Data.SalaryCertificateRepository _certRepo = new();
        private readonly Data.CompensationRepository _compRepo = new();
        private readonly Data.EmployeeRepository _empRepo = new();

        // Company
        private string _companyName;
        public string CompanyName { get => _companyName; set => SetField(ref _companyName, value); }
        private readonly Data.StatutorySchemeRepository _schemeRepo = new();
        /// <summary>
        /// A plain List, so additions are announced by raising PropertyChanged for the whole
        /// property rather than through per-item notifications.
        /// </summary>
        public List<Models.StatutoryScheme> Schemes { get; private set; } = new();
        public decimal LateRatePerMin { get => _lateRatePerMin; set => SetField(ref _lateRatePerMin, value); }
        public decimal EarlyRatePerMin { get => _earlyRatePerMin; set => SetField(ref _earlyRatePerMin, value); }
        public decimal OTMult { get => _otMult; set => SetField(ref _otMult, value); }
        public int GraceMins { get => _graceMins; set => SetField(ref _graceMins, value); }
        public int LateNotifMins { get => _lateNotifMins; set => SetField(ref _lateNotifMins, value); }
        private Models.PayCycle _payCycle;
        private Models.AbsenceDeductMode _absMode;
        private decimal _lateRatePerMin;
        private decimal _earlyRatePerMin;
        private decimal _otMult;
        private int _graceMins;
        private int _lateNotifMins;
        private bool _enableLateNotif;
        public Models.PayCycle PayCycle { get => _payCycle; set => SetField(ref _payCycle, value); }
        public Models.AbsenceDeductMode AbsMode { get => _absMode; set => SetField(ref _absMode, value); }
        public bool EnableLateNotif { get => _enableLateNotif; set => SetField(ref _enableLateNotif, value); }

        // Commands
        public RelayCommand SaveCommand { get; }
        public RelayCommand OpenCertBuilderCommand { get; }
        public RelayCommand AddSchemeCommand { get; }
        public RelayCommand SaveSchemesCommand { get; }
        public SettingsViewModel(Data.SettingsRepository settRepo)
        {
            _settRepo = settRepo;
            // Each CanExecute lambda reads AppSession.IsAdmin when it is queried, not once at
            // construction.
            SaveCommand = new RelayCommand(Save, () => AppSession.IsAdmin);
            OpenCertBuilderCommand = new RelayCommand(OpenCertBuilder, () => AppSession.IsAdmin);
            AddSchemeCommand = new RelayCommand(AddScheme, () => AppSession.IsAdmin);
            SaveSchemesCommand = new RelayCommand(SaveSchemes, () => AppSession.IsAdmin);
        }

        /// <summary>
        /// Reloads on every activation, so edits that were never saved are replaced by stored
        /// values when the user returns.
        /// </summary>
        public void OnActivated() => LoadData();

        private void LoadData()
        {
            var s = _settRepo.Load();
            CompanyName = s.CompanyName;
            LateRatePerMin = s.DefaultLateDeductionPerMinute;
            EarlyRatePerMin = s.DefaultEarlyLeaveDeductionPerMinute;
            OTMult = s.DefaultOvertimeMultiplier;
            GraceMins = s.DefaultGracePeriodMinutes;
            PayCycle = s.DefaultPayCycle;
            AbsMode = s.AbsenceDeductMode;
            EnableLateNotif = s.EnableLateNotifications;
            LateNotifMins = s.LateNotificationAfterMinutes;
            Schemes = _schemeRepo.GetAll(false);
            // The private setter does not notify, so the change is raised explicitly.
            OnPropertyChanged(nameof(Schemes));
        }

        private void Save()
        {
            // Only these nine values are copied into a new object. Nothing from the record read in
            // LoadData is carried over.
            var s = new Models.AppSettings
            {
                CompanyName = CompanyName,
                DefaultLateDeductionPerMinute = LateRatePerMin,
                DefaultEarlyLeaveDeductionPerMinute = EarlyRatePerMin,
                DefaultOvertimeMultiplier = OTMult,
                DefaultGracePeriodMinutes = GraceMins,
                DefaultPayCycle = PayCycle,
                AbsenceDeductMode = AbsMode,
                EnableLateNotifications = EnableLateNotif,
                LateNotificationAfterMinutes = LateNotifMins
            };
            _settRepo.Save(s);
            // Runs only after the repository save returns without throwing, so a failed save
            // leaves the session settings unchanged.
            AppSession.Settings = s;
            HandyControl.Controls.MessageBox.Show(
                "Settings saved.", "Saved",
                System.Windows.MessageBoxButton.OK,
                System.Windows.MessageBoxImage.Information);
        }
        private void AddScheme()
        {
            // SortOrder takes the count before the add, so three existing schemes give 3. Id stays
            // 0, which marks the entry as unsaved.
            Schemes.Add(new Models.StatutoryScheme
            {
                AuthorityName = "New Authority",
                IsActive = true,
                SortOrder = Schemes.Count
            });
            OnPropertyChanged(nameof(Schemes));
        }

        private void SaveSchemes()
        {
            foreach (var s in Schemes)
            {
                // The id returned by Insert is stored on the scheme, so a second save updates it
                // instead of inserting a duplicate.
                if (s.Id == 0) s.Id = _schemeRepo.Insert(s);
                else _schemeRepo.Update(s);
            }
            HandyControl.Controls.MessageBox.Show(
                "Statutory schemes saved.", "Saved",
                System.Windows.MessageBoxButton.OK,
                System.Windows.MessageBoxImage.Information);
        }
        private void OpenCertBuilder()
        {
            // Falls back to "My Company" when the session has no settings. ShowDialog blocks until
            // the dialog, owned by the main window, is closed.
            var dlg = new PayrollApp.Views.SalaryCertificateDialog(
                null, _certRepo, _compRepo,
                AppSession.Settings?.CompanyName ?? "My Company", _empRepo)
            { Owner = System.Windows.Application.Current.MainWindow };
            dlg.ShowDialog();
        }
    }
}
