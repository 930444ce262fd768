/*
 * Supplies open MySQL connections to the repositories and builds the payroll database from a
 * connection string. Initialize works in two stages. First it creates the database through a
 * server-level connection with no Database key. Then, on a connection to that database, it runs
 * the schema batch, adds the AppInfo marker row and adds the first account if the employees table
 * is empty. Only after all of that succeeds does it keep the full connection string in a static
 * field. GetConnection falls back to that field when ConnectionFactory gives nothing, so a
 * database just created in this process can be used before settings and credentials are saved.
 * Running Initialize again on an existing database only adds what is missing.
 */
using MySql.Data.MySqlClient;
using PayrollApp.Database;
using System;

namespace PayrollApp.Data
{
    /// <summary>
    /// Hands the repositories their connections and creates the payroll database. A connection
    /// comes from the saved settings and credentials (ConnectionFactory); until those exist, from
    /// the connection string of the last Initialize in this process.
    /// </summary>
    public static class DatabaseManager
    {
        /// <summary>
        /// Set only at the end of a successful Initialize, so a failure partway through keeps the
        /// earlier value. It lives in process memory only; nothing in this class writes it to
        /// settings.
        /// </summary>
        private static string _initializedConnectionString;

        // ── Connection ────────────────────────────────────────
        /// <summary>A new, already open connection; the caller disposes it.</summary>
        public static MySqlConnection GetConnection()
        {
            // Saved settings win. The remembered string is used only when ConnectionFactory
            // returns null or an empty string.
            string cs = ConnectionFactory.GetSqlConnection();
            if (string.IsNullOrEmpty(cs)) cs = _initializedConnectionString;
            // Both being empty means there is no saved database and no Initialize has run in this
            // process. Throwing here keeps repositories from building a connection with no server
            // or database.
            if (string.IsNullOrEmpty(cs))
                throw new InvalidOperationException("No database is configured. Select or create a database first.");

            // The connection is opened before it is returned, so callers can run commands at once.
            // An unreachable server or a bad login throws from Open, and then no connection is
            // handed out.
            var conn = new MySqlConnection(cs);
            conn.Open();
            return conn;
        }

        // ── Create / update the database ──────────────────────
        /// <summary>
        /// Creates the named database and every missing table, the AppInfo row the database page
        /// checks, and an Admin account (admin / admin) while there is no employee.
        /// </summary>
        public static void Initialize(string connectionString)
        {
            // The same reading options as ConnectionFactory, so enum and flag columns read as numbers.
            var builder = new MySqlConnectionStringBuilder(connectionString)
            {
                CharacterSet        = "utf8mb4",
                ConvertZeroDateTime = true,
                AllowZeroDateTime   = true,
                TreatTinyAsBoolean  = false
            };
            // The name is read from the parsed string; for example, Database=payroll_0102251430
            // gives payroll_0102251430. The name is needed both for CREATE DATABASE and for the
            // second connection.
            string database = builder.Database;
            if (string.IsNullOrWhiteSpace(database))
                throw new ArgumentException("The connection string names no database.", nameof(connectionString));

            // This copy has Database cleared so it connects to the server alone, because opening a
            // connection to a database that does not exist yet would fail.
            var server = new MySqlConnectionStringBuilder(builder.ConnectionString) { Database = "" };
            using (var conn = new MySqlConnection(server.ConnectionString))
            {
                conn.Open();
                // A database name cannot be passed as a parameter, so it is quoted as an
                // identifier with each backtick doubled; a`b becomes `a``b`. IF NOT EXISTS lets an
                // existing database be reused and extended instead of failing.
                using var cmd = new MySqlCommand(
                    $"CREATE DATABASE IF NOT EXISTS `{database.Replace("`", "``")}` CHARACTER SET utf8mb4;", conn);
                cmd.ExecuteNonQuery();
            }

            // This connection uses the builder's string with the reading options set above. It is
            // the same string that is later kept for GetConnection.
            using (var conn = new MySqlConnection(builder.ConnectionString))
            {
                conn.Open();
                // Schema holds many CREATE TABLE statements that run as one batch. Each one is IF
                // NOT EXISTS, so existing tables and their rows stay as they are. The order
                // matters because each foreign key must point to a table created earlier:
                // work_schedules comes before employees, and employees and payroll_periods come
                // before payroll_entries.
                using (var cmd = new MySqlCommand(Schema, conn)) cmd.ExecuteNonQuery();

                // AppName is the primary key, so INSERT IGNORE adds the marker once. An existing
                // row is left unchanged, even one with a different SchemaVersion. MySQLPage
                // accepts a database only when this row exists with SchemaVersion 1.
                using (var cmd = new MySqlCommand(
                    "INSERT IGNORE INTO AppInfo (AppName, SchemaVersion) VALUES (@n, @v);", conn))
                {
                    cmd.Parameters.AddWithValue("@n", "PayrollApp");
                    cmd.Parameters.AddWithValue("@v", 1);
                    cmd.ExecuteNonQuery();
                }

                // COUNT(*) comes back as a 64-bit integer, hence the cast to long. Any employee
                // row, active or not, stops the first account from being added, so rerunning
                // Initialize on a database that has employees adds no account.
                using (var cmd = new MySqlCommand("SELECT COUNT(*) FROM employees;", conn))
                    if ((long)cmd.ExecuteScalar() == 0) InsertAdmin(conn);
            }

            // Reached only when every step above succeeded. An exception anywhere earlier leaves
            // the previously remembered string in place.
            _initializedConnectionString = builder.ConnectionString;
        }

        /// <summary>The first account, so a new database can be signed in to.</summary>
        private static void InsertAdmin(MySqlConnection conn)
        {
            // The password is stored as the result of LoginViewModel.HashPassword rather than as
            // text. The password_hash column holds at most 64 characters.
            string hash = ViewModels.LoginViewModel.HashPassword("admin");

            // employee_code is UNIQUE, so the fixed code ADMIN can exist only once. Columns not
            // listed take their defaults, such as pay_type 1 and grace_period_minutes 5.
            using var cmd = new MySqlCommand(@"
                INSERT INTO employees (employee_code, full_name, hire_date, is_active, username, password_hash, role)
                VALUES (@code, @name, @hire, 1, @user, @pass, @role);", conn);
            cmd.Parameters.AddWithValue("@code", "ADMIN");
            cmd.Parameters.AddWithValue("@name", "Administrator");
            // hire_date is NOT NULL with no default, so a value must be supplied; the day of
            // creation is used.
            cmd.Parameters.AddWithValue("@hire", DateTime.Today);
            cmd.Parameters.AddWithValue("@user", "admin");
            cmd.Parameters.AddWithValue("@pass", hash);
            // The role is stored as the enum's number to match the TINYINT column, which the
            // reading options in Initialize keep numeric. This value replaces the column default
            // of 2.
            cmd.Parameters.AddWithValue("@role", (int)Models.UserRole.Admin);
            cmd.ExecuteNonQuery();
        }

        // ── Schema (every table the repositories use) ─────────
        private const string Schema = @"
CREATE TABLE IF NOT EXISTS AppInfo (
    AppName       VARCHAR(50) NOT NULL PRIMARY KEY,
    SchemaVersion INT         NOT NULL);

CREATE TABLE IF NOT EXISTS app_settings (
    setting_key   VARCHAR(64) NOT NULL PRIMARY KEY,
    setting_value TEXT        NULL);

CREATE TABLE IF NOT EXISTS work_schedules (
    id              INT AUTO_INCREMENT PRIMARY KEY,
    name            VARCHAR(100) NOT NULL,
    description     VARCHAR(255) NULL,
    works_monday    TINYINT(1)   NOT NULL DEFAULT 1,
    works_tuesday   TINYINT(1)   NOT NULL DEFAULT 1,
    works_wednesday TINYINT(1)   NOT NULL DEFAULT 1,
    works_thursday  TINYINT(1)   NOT NULL DEFAULT 1,
    works_friday    TINYINT(1)   NOT NULL DEFAULT 1,
    works_saturday  TINYINT(1)   NOT NULL DEFAULT 0,
    works_sunday    TINYINT(1)   NOT NULL DEFAULT 0,
    shift_type      TINYINT      NOT NULL DEFAULT 0,
    shift1_start    TIME         NOT NULL DEFAULT '09:00:00',
    shift1_end      TIME         NOT NULL DEFAULT '17:00:00',
    shift2_start    TIME         NOT NULL DEFAULT '16:00:00',
    shift2_end      TIME         NOT NULL DEFAULT '19:00:00',
    break_minutes   INT          NOT NULL DEFAULT 0,
    is_default      TINYINT(1)   NOT NULL DEFAULT 0);

CREATE TABLE IF NOT EXISTS employees (
    id                               INT AUTO_INCREMENT PRIMARY KEY,
    employee_code                    VARCHAR(50)   NOT NULL UNIQUE,
    full_name                        VARCHAR(150)  NOT NULL,
    national_id                      VARCHAR(50)   NULL,
    nationality                      VARCHAR(100)  NULL,
    department                       VARCHAR(100)  NULL,
    position                         VARCHAR(100)  NULL,
    phone                            VARCHAR(50)   NULL,
    email                            VARCHAR(150)  NULL,
    pay_type                         TINYINT       NOT NULL DEFAULT 1,
    hourly_rate                      DECIMAL(12,4) NOT NULL DEFAULT 0,
    monthly_salary                   DECIMAL(12,2) NOT NULL DEFAULT 0,
    overtime_multiplier              DECIMAL(6,2)  NOT NULL DEFAULT 1.50,
    work_schedule_id                 INT           NULL,
    grace_period_minutes             INT           NOT NULL DEFAULT 5,
    annual_leave_entitlement         DECIMAL(6,2)  NOT NULL DEFAULT 21,
    sick_leave_entitlement           DECIMAL(6,2)  NOT NULL DEFAULT 14,
    late_deduction_per_minute        DECIMAL(10,4) NOT NULL DEFAULT 0,
    early_leave_deduction_per_minute DECIMAL(10,4) NOT NULL DEFAULT 0,
    is_active                        TINYINT(1)    NOT NULL DEFAULT 1,
    hire_date                        DATE          NOT NULL,
    termination_date                 DATE          NULL,
    username                         VARCHAR(50)   NULL,
    password_hash                    VARCHAR(64)   NULL,
    role                             TINYINT       NOT NULL DEFAULT 2,
    KEY (username),
    FOREIGN KEY (work_schedule_id) REFERENCES work_schedules(id) ON DELETE SET NULL);

CREATE TABLE IF NOT EXISTS attendance_records (
    id                  INT AUTO_INCREMENT PRIMARY KEY,
    employee_id         INT          NOT NULL,
    work_date           DATE         NOT NULL,
    clock_in            DATETIME     NULL,
    clock_out           DATETIME     NULL,
    break_minutes       INT          NOT NULL DEFAULT 0,
    status              TINYINT      NOT NULL DEFAULT 0,
    notes               VARCHAR(500) NULL,
    worked_minutes      DOUBLE       NOT NULL DEFAULT 0,
    late_minutes        DOUBLE       NOT NULL DEFAULT 0,
    early_leave_minutes DOUBLE       NOT NULL DEFAULT 0,
    overtime_minutes    DOUBLE       NOT NULL DEFAULT 0,
    overtime_status     TINYINT      NOT NULL DEFAULT 0,
    is_weekend_ot       TINYINT(1)   NOT NULL DEFAULT 0,
    is_locked           TINYINT(1)   NOT NULL DEFAULT 0,
    UNIQUE KEY (employee_id, work_date),
    KEY (work_date),
    FOREIGN KEY (employee_id) REFERENCES employees(id));

CREATE TABLE IF NOT EXISTS payroll_periods (
    id         INT AUTO_INCREMENT PRIMARY KEY,
    name       VARCHAR(100) NOT NULL,
    start_date DATE         NOT NULL,
    end_date   DATE         NOT NULL,
    cycle      TINYINT      NOT NULL DEFAULT 2,
    is_locked  TINYINT(1)   NOT NULL DEFAULT 0,
    locked_at  DATETIME     NULL,
    locked_by  VARCHAR(150) NULL);

CREATE TABLE IF NOT EXISTS payroll_entries (
    id                     INT AUTO_INCREMENT PRIMARY KEY,
    payroll_period_id      INT           NOT NULL,
    employee_id            INT           NOT NULL,
    total_worked_hours     DOUBLE        NOT NULL DEFAULT 0,
    total_late_minutes     DOUBLE        NOT NULL DEFAULT 0,
    total_early_leave      DOUBLE        NOT NULL DEFAULT 0,
    total_overtime_hours   DOUBLE        NOT NULL DEFAULT 0,
    days_present           INT           NOT NULL DEFAULT 0,
    days_absent            INT           NOT NULL DEFAULT 0,
    days_leave             INT           NOT NULL DEFAULT 0,
    days_holiday           INT           NOT NULL DEFAULT 0,
    base_pay               DECIMAL(12,2) NOT NULL DEFAULT 0,
    overtime_pay           DECIMAL(12,2) NOT NULL DEFAULT 0,
    late_deduction         DECIMAL(12,2) NOT NULL DEFAULT 0,
    early_leave_deduct     DECIMAL(12,2) NOT NULL DEFAULT 0,
    absence_deduction      DECIMAL(12,2) NOT NULL DEFAULT 0,
    other_deductions       DECIMAL(12,2) NOT NULL DEFAULT 0,
    other_bonuses          DECIMAL(12,2) NOT NULL DEFAULT 0,
    total_allowances       DECIMAL(12,2) NOT NULL DEFAULT 0,
    total_deductions_fixed DECIMAL(12,2) NOT NULL DEFAULT 0,
    generated_at           DATETIME      NOT NULL,
    notes                  TEXT          NULL,
    UNIQUE KEY (payroll_period_id, employee_id),
    FOREIGN KEY (payroll_period_id) REFERENCES payroll_periods(id) ON DELETE CASCADE,
    FOREIGN KEY (employee_id) REFERENCES employees(id));

CREATE TABLE IF NOT EXISTS employee_compensations (
    id          INT AUTO_INCREMENT PRIMARY KEY,
    employee_id INT           NOT NULL,
    type        TINYINT       NOT NULL,
    category    TINYINT       NOT NULL,
    custom_name VARCHAR(100)  NOT NULL DEFAULT '',
    amount      DECIMAL(12,2) NOT NULL,
    KEY (employee_id, type),
    FOREIGN KEY (employee_id) REFERENCES employees(id));

CREATE TABLE IF NOT EXISTS employee_eosb_items (
    id          INT AUTO_INCREMENT PRIMARY KEY,
    employee_id INT           NOT NULL,
    custom_name VARCHAR(100)  NOT NULL DEFAULT '',
    description VARCHAR(255)  NOT NULL DEFAULT '',
    amount      DECIMAL(12,2) NOT NULL,
    FOREIGN KEY (employee_id) REFERENCES employees(id));

CREATE TABLE IF NOT EXISTS employee_leaves (
    id           INT AUTO_INCREMENT PRIMARY KEY,
    employee_id  INT          NOT NULL,
    type         TINYINT      NOT NULL,
    status       TINYINT      NOT NULL DEFAULT 0,
    start_date   DATE         NOT NULL,
    end_date     DATE         NOT NULL,
    working_days INT          NOT NULL,
    reason       VARCHAR(500) NULL,
    notes        TEXT         NULL,
    applied_on   DATETIME     NOT NULL,
    approved_by  VARCHAR(150) NULL,
    approved_on  DATETIME     NULL,
    FOREIGN KEY (employee_id) REFERENCES employees(id));

CREATE TABLE IF NOT EXISTS leave_balances (
    id                 INT AUTO_INCREMENT PRIMARY KEY,
    employee_id        INT          NOT NULL,
    year               INT          NOT NULL,
    annual_entitlement DECIMAL(6,2) NOT NULL DEFAULT 21,
    annual_used        DECIMAL(6,2) NOT NULL DEFAULT 0,
    sick_entitlement   DECIMAL(6,2) NOT NULL DEFAULT 14,
    sick_used          DECIMAL(6,2) NOT NULL DEFAULT 0,
    unpaid_days        DECIMAL(6,2) NOT NULL DEFAULT 0,
    UNIQUE KEY (employee_id, year),
    FOREIGN KEY (employee_id) REFERENCES employees(id));

CREATE TABLE IF NOT EXISTS statutory_schemes (
    id             INT AUTO_INCREMENT PRIMARY KEY,
    authority_name VARCHAR(150) NOT NULL DEFAULT '',
    description    VARCHAR(255) NOT NULL DEFAULT '',
    employee_rate  DECIMAL(6,3) NOT NULL DEFAULT 0,
    employer_rate  DECIMAL(6,3) NOT NULL DEFAULT 0,
    is_active      TINYINT(1)   NOT NULL DEFAULT 1,
    sort_order     INT          NOT NULL DEFAULT 0);

CREATE TABLE IF NOT EXISTS salary_certificate_template (
    id                   INT          NOT NULL PRIMARY KEY,
    logo_path            VARCHAR(500) NULL,
    title_text           VARCHAR(255) NULL,
    title_bold           TINYINT(1)   NOT NULL DEFAULT 1,
    title_font_size      INT          NOT NULL DEFAULT 20,
    title_alignment      VARCHAR(10)  NULL,
    date_label           VARCHAR(100) NULL,
    date_alignment       VARCHAR(10)  NULL,
    intro_text           TEXT         NULL,
    intro_bold           TINYINT(1)   NOT NULL DEFAULT 0,
    intro_font_size      INT          NOT NULL DEFAULT 10,
    intro_alignment      VARCHAR(10)  NULL,
    table_heading        VARCHAR(255) NULL,
    table_heading_bold   TINYINT(1)   NOT NULL DEFAULT 1,
    table_heading_size   INT          NOT NULL DEFAULT 11,
    conclusion_text      TEXT         NULL,
    conclusion_bold      TINYINT(1)   NOT NULL DEFAULT 0,
    conclusion_font_size INT          NOT NULL DEFAULT 10,
    conclusion_alignment VARCHAR(10)  NULL,
    signatory_name       VARCHAR(150) NULL,
    signatory_title      VARCHAR(150) NULL,
    footer_text          VARCHAR(500) NULL,
    footer_alignment     VARCHAR(10)  NULL,
    footer_font_size     INT          NOT NULL DEFAULT 8);
";
    }
}
