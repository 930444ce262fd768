/*
 * Keeps application settings as key-value text rows in app_settings and maps them to and from an
 * AppSettings object. Load starts from a new AppSettings, overwrites only the properties whose
 * keys it finds and ignores any other key. Save writes each property back under the same keys, so
 * both methods must agree on the key names and text formats.
 */
using MySql.Data.MySqlClient;
using PayrollApp.Models;

namespace PayrollApp.Data
{
    public class SettingsRepository
    {
        public AppSettings Load()
        {
            var s = new AppSettings();
            using var conn = DatabaseManager.GetConnection();
            using var cmd = new MySqlCommand("SELECT setting_key, setting_value FROM app_settings;", conn);
            using var r = cmd.ExecuteReader();
            while (r.Read())
            {
                string key = r["setting_key"].ToString();
                // A NULL setting_value arrives as DBNull, whose ToString yields an empty string,
                // so for numeric keys the parse helpers give 0.
                string val = r["setting_value"]?.ToString();
                switch (key)
                {
                    case "company_name": s.CompanyName = val; break;
                    case "company_logo": s.CompanyLogo = val; break;
                    case "default_late_ded_per_min": s.DefaultLateDeductionPerMinute = ParseDecimal(val); break;
                    case "default_early_ded_per_min": s.DefaultEarlyLeaveDeductionPerMinute = ParseDecimal(val); break;
                    case "default_overtime_multiplier": s.DefaultOvertimeMultiplier = ParseDecimal(val); break;
                    case "default_grace_minutes": s.DefaultGracePeriodMinutes = ParseInt(val); break;
                    // Enums are stored as their integer value, and casting an integer that matches
                    // no member still succeeds without error.
                    case "default_pay_cycle": s.DefaultPayCycle = (PayCycle)ParseInt(val); break;
                    case "absence_deduct_mode": s.AbsenceDeductMode = (AbsenceDeductMode)ParseInt(val); break;
                    // Only the exact text "1" turns notifications on; "true" or "yes" leave them
                    // off.
                    case "enable_late_notifications": s.EnableLateNotifications = val == "1"; break;
                    case "late_notification_after_minutes": s.LateNotificationAfterMinutes = ParseInt(val); break;
                }
            }
            return s;
        }

        public void Save(AppSettings s)
        {
            // Each call opens its own connection and upserts one key. ON DUPLICATE KEY only
            // overwrites an existing row when setting_key is a unique or primary key.
            void Set(string key, string val)
            {
                using var conn = DatabaseManager.GetConnection();
                using var cmd = new MySqlCommand(@"
                                                INSERT INTO app_settings (setting_key, setting_value) VALUES (@k, @v)
                                                ON DUPLICATE KEY UPDATE setting_value=@v;", conn);
                cmd.Parameters.AddWithValue("@k", key);
                cmd.Parameters.AddWithValue("@v", val);
                cmd.ExecuteNonQuery();
            }

            Set("company_name", s.CompanyName);
            Set("company_logo", s.CompanyLogo);
            // decimal.ToString here and decimal.TryParse in Load both use the current culture, so
            // a value like 1.5 reads back correctly only under a culture with the same decimal
            // separator.
            Set("default_late_ded_per_min", s.DefaultLateDeductionPerMinute.ToString());
            Set("default_early_ded_per_min", s.DefaultEarlyLeaveDeductionPerMinute.ToString());
            Set("default_overtime_multiplier", s.DefaultOvertimeMultiplier.ToString());
            Set("default_grace_minutes", s.DefaultGracePeriodMinutes.ToString());
            Set("default_pay_cycle", ((int)s.DefaultPayCycle).ToString());
            Set("absence_deduct_mode", ((int)s.AbsenceDeductMode).ToString());
            Set("enable_late_notifications", s.EnableLateNotifications ? "1" : "0");
            Set("late_notification_after_minutes", s.LateNotificationAfterMinutes.ToString());
        }

        /// <summary>
        /// Empty or unparseable text becomes 0 instead of throwing, for example "abc" gives 0m.
        /// </summary>
        private static decimal ParseDecimal(string v) =>
            decimal.TryParse(v, out var d) ? d : 0m;
        private static int ParseInt(string v) =>
            int.TryParse(v, out var i) ? i : 0;
    }
}
