/*
 * Builds a MySQL connection string from the application settings and the stored credentials, using
 * localhost, payroll_db and port 3306 when those settings are empty.
 */
using MySql.Data.MySqlClient;
using PayrollApp.Helpers;
using PayrollApp.Properties;

namespace PayrollApp.Database
{
    public static class ConnectionFactory
    {
        public static string GetSqlConnection()
        {
            string server = Settings.Default.Server;
            string database = Settings.Default.Database;
            // An empty or non-numeric Port setting falls back to 3306.
            int port = int.TryParse(Settings.Default.Port, out var p) ? p : 3306;

            // Credentials are read on every call, so a change shows up in the next string built.
            var (username, password) = CredentialManagerHelper.Get();

            if (string.IsNullOrEmpty(server)) server = "localhost";
            if (string.IsNullOrEmpty(database)) database = "payroll_db";
            // Missing credentials produce an empty string rather than an exception, so callers
            // must check the result before connecting.
            if (string.IsNullOrEmpty(username) || string.IsNullOrEmpty(password))
                return string.Empty;

            // TreatTinyAsBoolean = false makes TINYINT columns come back as numbers rather than
            // bool, and ConvertZeroDateTime turns zero dates into DateTime.MinValue instead of
            // throwing.
            var builder = new MySqlConnectionStringBuilder
            {
                Server = server,
                Port = (uint)port,
                Database = database,
                UserID = username,
                Password = password,
                SslMode = MySqlSslMode.Preferred,
                CharacterSet = "utf8mb4",
                ConvertZeroDateTime = true,
                AllowZeroDateTime = true,
                TreatTinyAsBoolean = false
            };

            // The builder quotes values itself, so a ';' in the password stays part of the
            // password.
            return builder.ConnectionString;
        }
    }
}
