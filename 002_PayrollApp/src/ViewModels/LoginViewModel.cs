using PayrollApp.Data;
using PayrollApp.Helpers;
using System;

namespace PayrollApp.ViewModels
{
    public class LoginViewModel : BaseViewModel
    {
        private string _username;
        private string _errorMessage;
        private bool   _isLoggingIn;

        public string Username
        {
            get => _username;
            set => SetField(ref _username, value);
        }
        public string       ErrorMessage { get => _errorMessage; set => SetField(ref _errorMessage, value); }
        public bool         IsLoggingIn  { get => _isLoggingIn;  set => SetField(ref _isLoggingIn, value); }
        public RelayCommand LoginCommand { get; }

        public string PasswordClear { get; set; }

        public event Action LoginSuccess;

        private readonly EmployeeRepository _empRepo  = new();
        private readonly SettingsRepository _settRepo = new();

        public LoginViewModel()
        {
            LoginCommand = new RelayCommand(Login,
                () => !IsLoggingIn);
        }

        private void Login()
        {
            ErrorMessage = null;

            if (string.IsNullOrWhiteSpace(Username) || string.IsNullOrWhiteSpace(PasswordClear))
            {
                ErrorMessage = "Please enter username and password.";
                return;
            }

            IsLoggingIn = true;
            try
            {
                string hashed = HashPassword(PasswordClear);
                var user = _empRepo.GetByUsername(Username);

                if (user == null || user.PasswordHash != hashed)
                {
                    ErrorMessage = "Invalid username or password.";
                    return;
                }

                AppSession.Settings    = _settRepo.Load();
                AppSession.CurrentUser = user;
                LoginSuccess?.Invoke();
            }
            catch (Exception ex)
            {
                ErrorMessage = $"Login failed: {ex.Message}";
            }
            finally
            {
                IsLoggingIn = false;
            }
        }

        internal static string HashPassword(string pwd)
        {
            using var sha = System.Security.Cryptography.SHA256.Create();
            var bytes = sha.ComputeHash(System.Text.Encoding.UTF8.GetBytes(pwd));
            return BitConverter.ToString(bytes).Replace("-", "").ToLower();
        }
    }
}
