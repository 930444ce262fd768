using System;
using CredentialManagement;

namespace PayrollApp.Helpers
{
    /// <summary>
    /// Stores database credentials in Windows Credential Manager (Windows Vault).
    /// Target key shown in Windows Credential Manager as: PayrollApp_DbCredentials
    /// Call Get() first — returns nulls if nothing is stored yet.
    /// </summary>
    internal class CredentialManagerHelper
    {
        private const string Target = "PayrollApp_DbCredentials";

        public static void Save(string username, string password)
        {
            using var c = new Credential();
            c.Target = Target;
            c.Username = username;
            // Encrypt with Windows DPAPI before storing.
            c.Password = SecureSettingsHelper.Encrypt(password);
            c.Type = CredentialType.Generic;
            // LocalComputer keeps the credential on this machine only; it does not roam.
            c.PersistanceType = PersistanceType.LocalComputer;
            c.Save();
        }

        /// <summary>
        /// Returns the stored username and password, or (null, null) if not found.
        /// </summary>
        public static (string Username, string Password) Get()
        {
            using var c = new Credential();
            c.Target = Target;
            c.Type = CredentialType.Generic;
            if (c.Load())
                return (c.Username, SecureSettingsHelper.Decrypt(c.Password));
            return (null, null);
        }

        public static void Delete()
        {
            using var c = new Credential();
            c.Target = Target;
            c.Type = CredentialType.Generic;
            // Deleting when nothing is stored is not treated as an error by this code.
            c.Delete();
        }
    }
}
