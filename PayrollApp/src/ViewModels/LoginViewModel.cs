/*
 * Signs a user in. After checking that both fields are filled, it looks up the account by username
 * and checks the password with VerifyPassword. On success it stores the settings and the user in
 * AppSession, then raises LoginSuccess. IsLoggingIn disables the command while this runs and is
 * reset in finally. Any exception, including one from decoding a malformed stored hash, becomes
 * ErrorMessage instead of propagating.
 */
using PayrollApp.Data;
using PayrollApp.Helpers;
using System;
using System.Linq;
using System.Security.Cryptography;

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

        /// <summary>
        /// A plain auto-property set from outside, so assigning it raises no change notification.
        /// </summary>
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
                var user = _empRepo.GetByUsername(Username);

                // An unknown user and a wrong password produce the same message.
                if (user == null || !VerifyPassword(PasswordClear, user.PasswordHash))
                {
                    ErrorMessage = "Invalid username or password.";
                    return;
                }

                // Settings are loaded before CurrentUser is set and before LoginSuccess fires, so
                // handlers find both already in place.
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

        /// <summary>
        /// Used for both hashing and verifying but not stored in the hash, so changing it makes
        /// every existing salted hash fail to verify.
        /// </summary>
        private const int HashIterations = 100_000;

        /// <summary>
        /// A random 16-byte salt and a 32-byte PBKDF2-SHA256 key, kept together as 64 Base64
        /// characters, the size of the password_hash column.
        /// </summary>
        internal static string HashPassword(string pwd)
        {
            byte[] salt = RandomNumberGenerator.GetBytes(16);
            byte[] key  = Rfc2898DeriveBytes.Pbkdf2(pwd, salt, HashIterations, HashAlgorithmName.SHA256, 32);
            return Convert.ToBase64String(salt.Concat(key).ToArray());
        }

        /// <summary>
        /// Checks a password against a hash that HashPassword made, or against one saved before
        /// salting: a single SHA-256 pass in 64 lower-case hex digits.
        /// </summary>
        internal static bool VerifyPassword(string pwd, string stored)
        {
            if (string.IsNullOrEmpty(stored)) return false;
            // Exactly 64 lower-case hex digits marks the unsalted format. Anything else is decoded
            // as Base64 salt followed by key.
            if (stored.Length == 64 && stored.All(c => c is >= '0' and <= '9' or >= 'a' and <= 'f'))
            {
                using var sha = SHA256.Create();
                var bytes = sha.ComputeHash(System.Text.Encoding.UTF8.GetBytes(pwd));
                return BitConverter.ToString(bytes).Replace("-", "").ToLower() == stored;
            }
            // Bytes 0–15 are the salt and the rest is the key. FixedTimeEquals compares without
            // stopping at the first difference and returns false if the lengths differ.
            byte[] saved = Convert.FromBase64String(stored);
            byte[] key   = Rfc2898DeriveBytes.Pbkdf2(pwd, saved[..16], HashIterations, HashAlgorithmName.SHA256, 32);
            return CryptographicOperations.FixedTimeEquals(key, saved[16..]);
        }
    }
}
