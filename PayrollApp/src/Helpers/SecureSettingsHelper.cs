using System;
using System.Security.Cryptography;
using System.Text;

namespace PayrollApp.Helpers
{
    /// <summary>
    /// SECURITY: Provides Windows DPAPI-backed encryption for sensitive values.
    /// Values are scoped to the current Windows user account and cannot be read
    /// by other accounts or extracted on a different machine.
    /// The encrypted value is stored as a base64 string.
    /// </summary>
    public static class SecureSettingsHelper
    {
        private static readonly string AppEntropySeed = "Payroll.2026";

        // Entropy combines the application seed with the machine and user names.
        private static byte[] GetEntropy()
        {
            // Renaming the machine or user account changes the entropy, so previously saved values
            // then decrypt to an empty string.
            string machine = Environment.MachineName;
            string user = Environment.UserName;
            string seed = AppEntropySeed + "-" + machine + "-" + user;
            return Encoding.UTF8.GetBytes(seed);
        }

        public static string Encrypt(string plainText)
        {
            // Null and empty both map to an empty string, so they cannot be told apart after a
            // round trip.
            if (string.IsNullOrEmpty(plainText)) return string.Empty;
            byte[] plain = Encoding.UTF8.GetBytes(plainText);
            byte[] encrypted = ProtectedData.Protect(plain, GetEntropy(), DataProtectionScope.CurrentUser);
            return Convert.ToBase64String(encrypted);
        }

        public static string Decrypt(string encryptedText)
        {
            if (string.IsNullOrEmpty(encryptedText)) return string.Empty;
            try
            {
                byte[] cipher = Convert.FromBase64String(encryptedText);
                byte[] plain = ProtectedData.Unprotect(cipher, GetEntropy(), DataProtectionScope.CurrentUser);
                return Encoding.UTF8.GetString(plain);
            }
            catch
            {
                // If decryption fails, the value may not be encrypted or may be invalid
                return string.Empty;
            }
        }
    }
}
