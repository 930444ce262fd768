/*
 * Reads and writes rows of the attendance_records table in MySQL and turns each row into an
 * AttendanceRecord, with the employee's name and code joined in from employees. Each public method
 * gets its own connection from DatabaseManager.GetConnection, runs one parameterised statement and
 * disposes both when its scope ends. Reads pass every row through Map, and full-record writes bind
 * their values through AddParams. Every UPDATE and DELETE here except LockByPeriod requires
 * is_locked=0, so rows locked for a period are left alone by them. Dates are cut to .Date before
 * binding so comparisons with work_date run on whole days.
 */
using System;
using System.Collections.Generic;
using MySql.Data.MySqlClient;
using PayrollApp.Models;

namespace PayrollApp.Data
{
    /// <summary>Attendance Data Access Layer.</summary>
    public class AttendanceRepository
    {
        // ── Get single record ─────────────────────────────────────────
        public AttendanceRecord GetByEmployeeAndDate(int employeeId, DateTime date)
        {
            // The inner JOIN means a record whose employee_id has no matching employees row is
            // never returned. If several rows share the same employee and day, only the first one
            // read is mapped.
            const string sql = @"
SELECT a.*, e.full_name, e.employee_code
FROM   attendance_records a
JOIN   employees e ON a.employee_id = e.id
WHERE  a.employee_id=@eid AND a.work_date=@date;";
            using var conn = DatabaseManager.GetConnection();
            using var cmd  = new MySqlCommand(sql, conn);
            cmd.Parameters.AddWithValue("@eid",  employeeId);
            cmd.Parameters.AddWithValue("@date", date.Date);
            using var r = cmd.ExecuteReader();
            // Yields null when the employee has no row for that day; ClockIn uses this to choose
            // between updating and inserting.
            return r.Read() ? Map(r) : null;
        }

        // ── Get records for a range ───────────────────────────────────
        public List<AttendanceRecord> GetByEmployee(int employeeId, DateTime from, DateTime to)
        {
            // BETWEEN includes both ends, so from 1 March to 3 March returns the rows for the 1st,
            // 2nd and 3rd, oldest first.
            const string sql = @"
SELECT a.*, e.full_name, e.employee_code
FROM   attendance_records a
JOIN   employees e ON a.employee_id = e.id
WHERE  a.employee_id=@eid AND a.work_date BETWEEN @from AND @to
ORDER  BY a.work_date;";
            var list = new List<AttendanceRecord>();
            using var conn = DatabaseManager.GetConnection();
            using var cmd  = new MySqlCommand(sql, conn);
            cmd.Parameters.AddWithValue("@eid",  employeeId);
            cmd.Parameters.AddWithValue("@from", from.Date);
            cmd.Parameters.AddWithValue("@to",   to.Date);
            using var r = cmd.ExecuteReader();
            while (r.Read()) list.Add(Map(r));
            return list;
        }

        // ── Get all records for a date range ─────────────────────────
        public List<AttendanceRecord> GetByDateRange(DateTime from, DateTime to)
        {
            // Same inclusive range as GetByEmployee but across all employees, sorted by day and
            // then by employee name within each day.
            const string sql = @"
SELECT a.*, e.full_name, e.employee_code
FROM   attendance_records a
JOIN   employees e ON a.employee_id = e.id
WHERE  a.work_date BETWEEN @from AND @to
ORDER  BY a.work_date, e.full_name;";
            var list = new List<AttendanceRecord>();
            using var conn = DatabaseManager.GetConnection();
            using var cmd  = new MySqlCommand(sql, conn);
            cmd.Parameters.AddWithValue("@from", from.Date);
            cmd.Parameters.AddWithValue("@to",   to.Date);
            using var r = cmd.ExecuteReader();
            while (r.Read()) list.Add(Map(r));
            return list;
        }

        // ── Get all of today's records ────────────────────────────────
        public List<AttendanceRecord> GetTodayAll()
            => GetByDateRange(DateTime.Today, DateTime.Today);

        // ── Quick clock-in ────────────────────────────────────────────
        public int ClockIn(int employeeId, DateTime clockInTime, int breakMinutes = 0)
        {
            // Only one row per employee and day is expected. If one exists, its clock_in and break
            // are overwritten and status goes back to 0, while clock_out and the computed minute
            // columns keep their old values.
            var existing = GetByEmployeeAndDate(employeeId, clockInTime.Date);
            if (existing != null)
            {
                using var conn = DatabaseManager.GetConnection();
                using var cmd  = new MySqlCommand(@"
UPDATE attendance_records
SET    clock_in=@ci, break_minutes=@brk, status=0
WHERE  id=@id AND is_locked=0;", conn);
                cmd.Parameters.AddWithValue("@ci",  clockInTime);
                cmd.Parameters.AddWithValue("@brk", breakMinutes);
                cmd.Parameters.AddWithValue("@id",  existing.Id);
                cmd.ExecuteNonQuery();
                // The existing id is returned even when the row is locked and the UPDATE changed
                // nothing, so callers cannot tell from the result whether the clock-in was stored.
                return existing.Id;
            }
            using (var conn = DatabaseManager.GetConnection())
            {
                // The INSERT and SELECT LAST_INSERT_ID() run as one batch on the same connection,
                // and ExecuteScalar returns the first column of the first result row, which is the
                // new id. Columns not listed keep the table's defaults.
                using var cmd = new MySqlCommand(@"
INSERT INTO attendance_records (employee_id,work_date,clock_in,break_minutes,status)
VALUES (@eid,@date,@ci,@brk,0);
SELECT LAST_INSERT_ID();", conn);
                cmd.Parameters.AddWithValue("@eid",  employeeId);
                cmd.Parameters.AddWithValue("@date", clockInTime.Date);
                cmd.Parameters.AddWithValue("@ci",   clockInTime);
                cmd.Parameters.AddWithValue("@brk",  breakMinutes);
                return Convert.ToInt32(cmd.ExecuteScalar());
            }
        }

        // ── Quick clock-out ───────────────────────────────────────────
        public void ClockOut(int recordId, DateTime clockOutTime)
        {
            // Only clock_out is written. Worked, late and overtime minutes are not recalculated
            // here. A locked or unknown id changes no rows and raises no error.
            using var conn = DatabaseManager.GetConnection();
            using var cmd  = new MySqlCommand(@"
UPDATE attendance_records SET clock_out=@co
WHERE  id=@id AND is_locked=0;", conn);
            cmd.Parameters.AddWithValue("@co", clockOutTime);
            cmd.Parameters.AddWithValue("@id", recordId);
            cmd.ExecuteNonQuery();
        }

        // ── Upsert single record ──────────────────────────────────────
        public int Save(AttendanceRecord a)
        {
            // An Id of 0 marks a record that has not been stored yet.
            if (a.Id == 0) return Insert(a);
            // Update skips locked rows without any signal, yet a.Id is still returned.
            Update(a); return a.Id;
        }

        private int Insert(AttendanceRecord a)
        {
            using var conn = DatabaseManager.GetConnection();
            // Every stored field is written, including is_locked, so a record can be created
            // already locked.
            using var cmd  = new MySqlCommand(@"
INSERT INTO attendance_records
    (employee_id,work_date,clock_in,clock_out,break_minutes,status,notes,
     worked_minutes,late_minutes,early_leave_minutes,overtime_minutes,
     overtime_status,is_weekend_ot,is_locked)
VALUES
    (@eid,@date,@ci,@co,@brk,@st,@notes,
     @wm,@lm,@elm,@otm,
     @ots,@wot,@lk);
SELECT LAST_INSERT_ID();", conn);
            AddParams(cmd, a);
            return Convert.ToInt32(cmd.ExecuteScalar());
        }

        private void Update(AttendanceRecord a)
        {
            using var conn = DatabaseManager.GetConnection();
            // employee_id and work_date are not in the SET list, so an update never moves a record
            // to another employee or day. is_locked can be set to 1 here but never cleared,
            // because the WHERE clause only matches unlocked rows.
            using var cmd  = new MySqlCommand(@"
UPDATE attendance_records SET
    clock_in=@ci, clock_out=@co, break_minutes=@brk, status=@st, notes=@notes,
    worked_minutes=@wm, late_minutes=@lm, early_leave_minutes=@elm,
    overtime_minutes=@otm, overtime_status=@ots,
    is_weekend_ot=@wot, is_locked=@lk
WHERE id=@id AND is_locked=0;", conn);
            AddParams(cmd, a);
            cmd.Parameters.AddWithValue("@id", a.Id);
            cmd.ExecuteNonQuery();
        }

        /// <summary>
        /// Sets status 1 only when the row is unlocked and has overtime minutes above zero. Nothing
        /// is returned, so a call that matched no row looks the same as one that did.
        /// </summary>
        public void ApproveOT(int recordId)
        {
            using var conn = DatabaseManager.GetConnection();
            using var cmd  = new MySqlCommand(@"
UPDATE attendance_records
SET    overtime_status = 1
WHERE  id = @id AND is_locked = 0 AND overtime_minutes > 0;", conn);
            cmd.Parameters.AddWithValue("@id", recordId);
            cmd.ExecuteNonQuery();
        }

        /// <summary>
        /// Same conditions as ApproveOT, but writes status 2.
        /// </summary>
        public void RejectOT(int recordId)
        {
            using var conn = DatabaseManager.GetConnection();
            using var cmd  = new MySqlCommand(@"
UPDATE attendance_records
SET    overtime_status = 2
WHERE  id = @id AND is_locked = 0 AND overtime_minutes > 0;", conn);
            cmd.Parameters.AddWithValue("@id", recordId);
            cmd.ExecuteNonQuery();
        }

        /// <summary>
        /// Only pending rows (status 0) are approved, so earlier rejections stay as they are.
        /// empFilter is one of two fixed strings and the id itself stays a bound parameter. The
        /// result is the number of rows changed.
        /// </summary>
        public int ApprovePendingOTByRange(DateTime from, DateTime to, int? employeeId = null)
        {
            string empFilter = employeeId.HasValue ? "AND employee_id = @eid" : "";
            using var conn = DatabaseManager.GetConnection();
            using var cmd  = new MySqlCommand($@"
UPDATE attendance_records
SET    overtime_status = 1
WHERE  work_date BETWEEN @from AND @to
  AND  overtime_minutes > 0
  AND  overtime_status  = 0   -- Pending only
  AND  is_locked        = 0
  {empFilter};", conn);
            cmd.Parameters.AddWithValue("@from", from.Date);
            cmd.Parameters.AddWithValue("@to",   to.Date);
            if (employeeId.HasValue) cmd.Parameters.AddWithValue("@eid", employeeId.Value);
            return cmd.ExecuteNonQuery();
        }

        /// <summary>
        /// Mirror of ApprovePendingOTByRange that writes 2. Already approved rows stay untouched.
        /// </summary>
        public int RejectPendingOTByRange(DateTime from, DateTime to, int? employeeId = null)
        {
            string empFilter = employeeId.HasValue ? "AND employee_id = @eid" : "";
            using var conn = DatabaseManager.GetConnection();
            using var cmd  = new MySqlCommand($@"
UPDATE attendance_records
SET    overtime_status = 2
WHERE  work_date BETWEEN @from AND @to
  AND  overtime_minutes > 0
  AND  overtime_status  = 0   -- Pending only
  AND  is_locked        = 0
  {empFilter};", conn);
            cmd.Parameters.AddWithValue("@from", from.Date);
            cmd.Parameters.AddWithValue("@to",   to.Date);
            if (employeeId.HasValue) cmd.Parameters.AddWithValue("@eid", employeeId.Value);
            return cmd.ExecuteNonQuery();
        }

        /// <summary>
        /// Unlike the pending-only variant, this also turns rejected rows into approved ones. Rows
        /// already at 1 are excluded, so the returned count covers only rows that actually changed.
        /// </summary>
        public int ApproveAllOTByRange(DateTime from, DateTime to, int? employeeId = null)
        {
            string empFilter = employeeId.HasValue ? "AND employee_id = @eid" : "";
            using var conn = DatabaseManager.GetConnection();
            using var cmd  = new MySqlCommand($@"
UPDATE attendance_records
SET    overtime_status = 1
WHERE  work_date BETWEEN @from AND @to
  AND  overtime_minutes > 0
  AND  overtime_status != 1   -- skip already-approved
  AND  is_locked        = 0
  {empFilter};", conn);
            cmd.Parameters.AddWithValue("@from", from.Date);
            cmd.Parameters.AddWithValue("@to",   to.Date);
            if (employeeId.HasValue) cmd.Parameters.AddWithValue("@eid", employeeId.Value);
            return cmd.ExecuteNonQuery();
        }

        /// <summary>
        /// Overrides earlier approvals too. Rows already at 2 are skipped, so the count reflects
        /// real changes.
        /// </summary>
        public int RejectAllOTByRange(DateTime from, DateTime to, int? employeeId = null)
        {
            string empFilter = employeeId.HasValue ? "AND employee_id = @eid" : "";
            using var conn = DatabaseManager.GetConnection();
            using var cmd  = new MySqlCommand($@"
UPDATE attendance_records
SET    overtime_status = 2
WHERE  work_date BETWEEN @from AND @to
  AND  overtime_minutes > 0
  AND  overtime_status != 2   -- skip already-rejected
  AND  is_locked        = 0
  {empFilter};", conn);
            cmd.Parameters.AddWithValue("@from", from.Date);
            cmd.Parameters.AddWithValue("@to",   to.Date);
            if (employeeId.HasValue) cmd.Parameters.AddWithValue("@eid", employeeId.Value);
            return cmd.ExecuteNonQuery();
        }

        /// <summary>
        /// Locked rows in the range survive the delete. The return value is the number of rows
        /// removed, with or without the employee filter.
        /// </summary>
        public int DeleteByRange(DateTime from, DateTime to, int? employeeId = null)
        {
            string empFilter = employeeId.HasValue ? "AND employee_id = @eid" : "";
            using var conn = DatabaseManager.GetConnection();
            using var cmd  = new MySqlCommand($@"
DELETE FROM attendance_records
WHERE  work_date BETWEEN @from AND @to
  AND  is_locked = 0
  {empFilter};", conn);
            cmd.Parameters.AddWithValue("@from", from.Date);
            cmd.Parameters.AddWithValue("@to",   to.Date);
            if (employeeId.HasValue) cmd.Parameters.AddWithValue("@eid", employeeId.Value);
            return cmd.ExecuteNonQuery();
        }

        /// <summary>
        /// Locks every employee's rows in the inclusive date range. Nothing in this class clears
        /// the flag again, and locked rows are then skipped by all the edits and deletes above.
        /// </summary>
        public void LockByPeriod(DateTime from, DateTime to)
        {
            using var conn = DatabaseManager.GetConnection();
            using var cmd  = new MySqlCommand(@"
UPDATE attendance_records SET is_locked=1
WHERE  work_date BETWEEN @from AND @to;", conn);
            cmd.Parameters.AddWithValue("@from", from.Date);
            cmd.Parameters.AddWithValue("@to",   to.Date);
            cmd.ExecuteNonQuery();
        }

        // ── Helpers ───────────────────────────────────────────────────
        private static void AddParams(MySqlCommand cmd, AttendanceRecord a)
        {
            // Shared by Insert and Update, so every parameter name here must match the
            // placeholders used in both statements.
            cmd.Parameters.AddWithValue("@eid",  a.EmployeeId);
            cmd.Parameters.AddWithValue("@date", a.WorkDate.Date);
            // Missing clock times are bound as DBNull so the columns are stored as SQL NULL.
            cmd.Parameters.AddWithValue("@ci",   a.ClockIn  .HasValue ? (object)a.ClockIn.Value  : DBNull.Value);
            cmd.Parameters.AddWithValue("@co",   a.ClockOut .HasValue ? (object)a.ClockOut.Value : DBNull.Value);
            cmd.Parameters.AddWithValue("@brk",  a.BreakMinutes);
            // Enums are stored as their integer values, and Map casts them back with the same enum
            // types.
            cmd.Parameters.AddWithValue("@st",   (int)a.Status);
            cmd.Parameters.AddWithValue("@notes",a.Notes);
            cmd.Parameters.AddWithValue("@wm",   a.WorkedMinutes);
            cmd.Parameters.AddWithValue("@lm",   a.LateMinutes);
            cmd.Parameters.AddWithValue("@elm",  a.EarlyLeaveMinutes);
            cmd.Parameters.AddWithValue("@otm",  a.OvertimeMinutes);
            cmd.Parameters.AddWithValue("@ots",  (int)a.OvertimeStatus);
            // Booleans are stored as 1 or 0.
            cmd.Parameters.AddWithValue("@wot",  a.IsWeekendOT ? 1 : 0);
            cmd.Parameters.AddWithValue("@lk",   a.IsLocked    ? 1 : 0);
        }

        private static AttendanceRecord Map(MySqlDataReader r)
        {
            // Nullable times are mapped to null when the column is DBNull. A NULL notes column
            // reads as DBNull, whose ToString gives an empty string rather than null.
            var a = new AttendanceRecord
            {
                Id         = r.GetInt32("id"),
                EmployeeId = Convert.ToInt32(r["employee_id"]),
                WorkDate   = Convert.ToDateTime(r["work_date"]),
                ClockIn    = r["clock_in"]  != DBNull.Value ? Convert.ToDateTime(r["clock_in"])  : null,
                ClockOut   = r["clock_out"] != DBNull.Value ? Convert.ToDateTime(r["clock_out"]) : null,
                BreakMinutes    = Convert.ToInt32(r["break_minutes"]),
                Status          = (AttendanceStatus)Convert.ToInt32(r["status"]),
                Notes           = r["notes"]?.ToString(),
                WorkedMinutes   = Convert.ToDouble(r["worked_minutes"]),
                LateMinutes     = Convert.ToDouble(r["late_minutes"]),
                EarlyLeaveMinutes= Convert.ToDouble(r["early_leave_minutes"]),
                OvertimeMinutes = Convert.ToDouble(r["overtime_minutes"]),
                IsLocked        = Convert.ToBoolean(r["is_locked"])
            };
            // If overtime_status is absent from the result set or NULL, the read or conversion
            // throws and the record falls back to Pending.
            try { a.OvertimeStatus = (OvertimeStatus)Convert.ToInt32(r["overtime_status"]); }
            catch { a.OvertimeStatus = OvertimeStatus.Pending; }
            // The same fallback for is_weekend_ot: a missing or NULL value becomes false.
            try { a.IsWeekendOT    = Convert.ToBoolean(r["is_weekend_ot"]); }
            catch { a.IsWeekendOT  = false; }
            // Employee is attached only when the joined name is present. Every query in this class
            // joins employees, so it is normally set, with Id copied from EmployeeId.
            if (r["full_name"] != DBNull.Value)
                a.Employee = new Employee { Id = a.EmployeeId,
                    FullName     = r["full_name"].ToString(),
                    EmployeeCode = r["employee_code"].ToString() };
            return a;
        }
    }
}
