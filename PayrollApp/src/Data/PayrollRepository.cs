/*
 * Stores payroll periods and the per-employee payroll entries computed for them, using one
 * connection per call from DatabaseManager.GetConnection and disposing it when the method ends.
 * LockPeriod sets a period's is_locked flag, and UpdatePeriodName and DeletePeriod honour it
 * through WHERE clauses that skip locked rows; UpsertEntry and the read methods do not look at it.
 * Entries are written with an insert-or-update statement and read back joined to employees.
 * MapPeriod and MapEntry turn rows into objects by column name.
 */
using PayrollApp.Models;
using MySql.Data.MySqlClient;
using System.Collections.Generic;

namespace PayrollApp.Data
{
    public class PayrollRepository
    {
        // ── Periods ───────────────────────────────────────────
        public List<PayrollPeriod> GetAllPeriods()
        {
            var list = new List<PayrollPeriod>();
            using var conn = DatabaseManager.GetConnection();
            using var cmd  = new MySqlCommand(
                "SELECT * FROM payroll_periods ORDER BY start_date DESC;", conn);
            using var r = cmd.ExecuteReader();
            while (r.Read()) list.Add(MapPeriod(r));
            return list;
        }

        public PayrollPeriod? GetPeriodById(int id)
        {
            using var conn = DatabaseManager.GetConnection();
            using var cmd  = new MySqlCommand(
                "SELECT * FROM payroll_periods WHERE id=@id;", conn);
            cmd.Parameters.AddWithValue("@id", id);
            using var r = cmd.ExecuteReader();
            return r.Read() ? MapPeriod(r) : null;
        }

        public int InsertPeriod(PayrollPeriod p)
        {
            using var conn = DatabaseManager.GetConnection();
            using var cmd  = new MySqlCommand(@"
                INSERT INTO payroll_periods (name,start_date,end_date,cycle,is_locked,locked_at,locked_by)
                VALUES (@n,@s,@e,@c,@lk,@la,@lb);
                SELECT LAST_INSERT_ID();", conn);
            cmd.Parameters.AddWithValue("@n",  p.Name);
            cmd.Parameters.AddWithValue("@s",  p.StartDate.Date);   // DATE column — نحفظ اليوم فقط بدون وقت
            cmd.Parameters.AddWithValue("@e",  p.EndDate.Date);
            cmd.Parameters.AddWithValue("@c",  (int)p.Cycle);
            cmd.Parameters.AddWithValue("@lk", p.IsLocked ? 1 : 0);
            cmd.Parameters.AddWithValue("@la", p.LockedAt.HasValue ? (object)p.LockedAt.Value : System.DBNull.Value);
            cmd.Parameters.AddWithValue("@lb", p.LockedBy);
            // The INSERT and SELECT LAST_INSERT_ID() share one batch and connection, so
            // ExecuteScalar returns the new period's id. p.Id is not used, and a period can be
            // inserted already locked if p.IsLocked is true.
            return System.Convert.ToInt32(cmd.ExecuteScalar());
        }

        public void UpdatePeriodName(int id, string newName)
        {
            using var conn = DatabaseManager.GetConnection();
            // On a locked period, or an id that does not exist, the WHERE matches nothing and the
            // call returns without error. The row count from ExecuteNonQuery is discarded, so
            // callers cannot tell these cases apart.
            using var cmd  = new MySqlCommand(@"
                UPDATE payroll_periods SET name=@n
                WHERE id=@id AND is_locked=0;", conn);
            cmd.Parameters.AddWithValue("@n",  newName);
            cmd.Parameters.AddWithValue("@id", id);
            cmd.ExecuteNonQuery();
        }

        public void DeletePeriod(int id)
        {
            using var conn = DatabaseManager.GetConnection();
            // This uses the same is_locked=0 guard as the rename, so a locked period is left in
            // place without any error.
            using var cmd  = new MySqlCommand(@"
                DELETE FROM payroll_periods WHERE id=@id AND is_locked=0;", conn);
            cmd.Parameters.AddWithValue("@id", id);
            cmd.ExecuteNonQuery();
        }

        public void LockPeriod(int id, string lockedBy)
        {
            using var conn = DatabaseManager.GetConnection();
            // Stamps locked_at with the local clock from DateTime.Now and sets the flag. There is
            // no is_locked condition here, so locking an already locked period replaces locked_at
            // and locked_by with the new values.
            using var cmd  = new MySqlCommand(@"
                UPDATE payroll_periods SET is_locked=1, locked_at=@la, locked_by=@lb
                WHERE id=@id;", conn);
            cmd.Parameters.AddWithValue("@la", System.DateTime.Now);
            cmd.Parameters.AddWithValue("@lb", lockedBy);
            cmd.Parameters.AddWithValue("@id", id);
            cmd.ExecuteNonQuery();
        }

        // ── Entries ───────────────────────────────────────────
        public List<PayrollEntry> GetEntriesByPeriod(int periodId)
        {
            var list = new List<PayrollEntry>();
            using var conn = DatabaseManager.GetConnection();
            // The inner JOIN drops entries whose employee_id matches no employees row, and it does
            // not filter on is_active, so entries for deactivated employees are still listed,
            // ordered by name. The extra employee columns feed the Employee object that MapEntry
            // attaches.
            using var cmd  = new MySqlCommand(@"
                SELECT pe.*, e.full_name, e.employee_code, e.national_id, e.department, e.position
                FROM payroll_entries pe
                JOIN employees e ON pe.employee_id = e.id
                WHERE pe.payroll_period_id=@pid
                ORDER BY e.full_name;", conn);
            cmd.Parameters.AddWithValue("@pid", periodId);
            using var r = cmd.ExecuteReader();
            while (r.Read()) list.Add(MapEntry(r));
            return list;
        }

        public void UpsertEntry(PayrollEntry e)
        {
            using var conn = DatabaseManager.GetConnection();
            // When the insert would duplicate an existing primary or unique key, ON DUPLICATE KEY
            // UPDATE overwrites that row's totals, pay figures, generated_at and notes instead.
            // payroll_period_id and employee_id are not in the update list and keep their stored
            // values. Each named parameter appears in both the VALUES and UPDATE parts but is
            // bound only once below.
            using var cmd  = new MySqlCommand(@"
                INSERT INTO payroll_entries
                    (payroll_period_id,employee_id,total_worked_hours,total_late_minutes,
                     total_early_leave,total_overtime_hours,days_present,days_absent,
                     days_leave,days_holiday,base_pay,overtime_pay,late_deduction,
                     early_leave_deduct,absence_deduction,other_deductions,other_bonuses,
                     total_allowances,total_deductions_fixed,
                     generated_at,notes)
                VALUES
                    (@pid,@eid,@twh,@tlm,@tel,@toh,@dp,@da,@dl,@dh,
                     @bp,@op,@ld,@eld,@ad,@od,@ob,
                     @ta,@tdf,
                     @ga,@notes)
                ON DUPLICATE KEY UPDATE
                    total_worked_hours=@twh, total_late_minutes=@tlm,
                    total_early_leave=@tel,  total_overtime_hours=@toh,
                    days_present=@dp, days_absent=@da, days_leave=@dl, days_holiday=@dh,
                    base_pay=@bp, overtime_pay=@op, late_deduction=@ld,
                    early_leave_deduct=@eld, absence_deduction=@ad,
                    other_deductions=@od, other_bonuses=@ob,
                    total_allowances=@ta, total_deductions_fixed=@tdf,
                    generated_at=@ga, notes=@notes;", conn);
            cmd.Parameters.AddWithValue("@pid",  e.PayrollPeriodId);
            cmd.Parameters.AddWithValue("@eid",  e.EmployeeId);
            cmd.Parameters.AddWithValue("@twh",  e.TotalWorkedHours);
            cmd.Parameters.AddWithValue("@tlm",  e.TotalLateMinutes);
            cmd.Parameters.AddWithValue("@tel",  e.TotalEarlyLeave);
            cmd.Parameters.AddWithValue("@toh",  e.TotalOvertimeHours);
            cmd.Parameters.AddWithValue("@dp",   e.DaysPresent);
            cmd.Parameters.AddWithValue("@da",   e.DaysAbsent);
            cmd.Parameters.AddWithValue("@dl",   e.DaysLeave);
            cmd.Parameters.AddWithValue("@dh",   e.DaysHoliday);
            cmd.Parameters.AddWithValue("@bp",   e.BasePay);
            cmd.Parameters.AddWithValue("@op",   e.OvertimePay);
            cmd.Parameters.AddWithValue("@ld",   e.LateDeduction);
            cmd.Parameters.AddWithValue("@eld",  e.EarlyLeaveDeduct);
            cmd.Parameters.AddWithValue("@ad",   e.AbsenceDeduction);
            cmd.Parameters.AddWithValue("@od",   e.OtherDeductions);
            cmd.Parameters.AddWithValue("@ob",   e.OtherBonuses);
            cmd.Parameters.AddWithValue("@ta",   e.TotalAllowances);
            cmd.Parameters.AddWithValue("@tdf",  e.TotalDeductionsFixed);
            cmd.Parameters.AddWithValue("@ga",   e.GeneratedAt);
            cmd.Parameters.AddWithValue("@notes", e.Notes);
            cmd.ExecuteNonQuery();
        }

        // ── Maps ──────────────────────────────────────────────
        private static PayrollPeriod MapPeriod(MySqlDataReader r) => new()
        {
            Id        = r.GetInt32("id"),
            Name      = r["name"]?.ToString(),
            StartDate = System.Convert.ToDateTime(r["start_date"]),
            EndDate   = System.Convert.ToDateTime(r["end_date"]),
            Cycle     = (PayCycle)System.Convert.ToInt32(r["cycle"]),
            IsLocked  = System.Convert.ToBoolean(r["is_locked"]),
            LockedAt  = r["locked_at"] != System.DBNull.Value ? System.Convert.ToDateTime(r["locked_at"]) : null,
            LockedBy  = r["locked_by"]?.ToString()
        };

        /// <summary>
        /// Builds an entry from a GetEntriesByPeriod row. Hour and minute totals are read as
        /// double, day counts as int and money as decimal. Convert throws on DBNull, so every
        /// column in the initializer must be non-NULL, while a NULL notes value becomes an empty
        /// string through DBNull.ToString.
        /// </summary>
        private static PayrollEntry MapEntry(MySqlDataReader r)
        {
            var entry = new PayrollEntry
            {
                Id                 = r.GetInt32("id"),
                PayrollPeriodId    = System.Convert.ToInt32(r["payroll_period_id"]),
                EmployeeId         = System.Convert.ToInt32(r["employee_id"]),
                TotalWorkedHours   = System.Convert.ToDouble(r["total_worked_hours"]),
                TotalLateMinutes   = System.Convert.ToDouble(r["total_late_minutes"]),
                TotalEarlyLeave    = System.Convert.ToDouble(r["total_early_leave"]),
                TotalOvertimeHours = System.Convert.ToDouble(r["total_overtime_hours"]),
                DaysPresent        = System.Convert.ToInt32(r["days_present"]),
                DaysAbsent         = System.Convert.ToInt32(r["days_absent"]),
                DaysLeave          = System.Convert.ToInt32(r["days_leave"]),
                DaysHoliday        = System.Convert.ToInt32(r["days_holiday"]),
                BasePay            = System.Convert.ToDecimal(r["base_pay"]),
                OvertimePay        = System.Convert.ToDecimal(r["overtime_pay"]),
                LateDeduction      = System.Convert.ToDecimal(r["late_deduction"]),
                EarlyLeaveDeduct   = System.Convert.ToDecimal(r["early_leave_deduct"]),
                AbsenceDeduction   = System.Convert.ToDecimal(r["absence_deduction"]),
                OtherDeductions    = System.Convert.ToDecimal(r["other_deductions"]),
                OtherBonuses       = System.Convert.ToDecimal(r["other_bonuses"]),
                GeneratedAt        = System.Convert.ToDateTime(r["generated_at"]),
                Notes              = r["notes"]?.ToString()
            };
            // حقول إضافية اختيارية — متوافقة مع القواعد القديمة
            try { entry.TotalAllowances       = System.Convert.ToDecimal(r["total_allowances"]); }
            catch { }
            // If the reader has no such column, or the value is NULL, the indexer or Convert
            // throws and the catch leaves the property at the PayrollEntry default. The same
            // applies to TotalAllowances just above.
            try { entry.TotalDeductionsFixed  = System.Convert.ToDecimal(r["total_deductions_fixed"]); }
            catch { }
            // A slim Employee is attached only when the joined full_name is not NULL, filling just
            // Id, name, code, national id, position and department. A NULL national_id, position
            // or department is shown as '-', whereas a NULL employee_code gives an empty string.
            if (r["full_name"] != System.DBNull.Value)
                entry.Employee = new Employee
                {
                    Id           = entry.EmployeeId,
                    FullName     = r["full_name"].ToString()!,
                    EmployeeCode = r["employee_code"].ToString()!,
                    NationalId   = r["national_id"] is System.DBNull ? "-" : r["national_id"].ToString(),
                    Position     = r["position"] is System.DBNull ? "-" : r["position"].ToString(),
                    Department   = r["department"] is System.DBNull ? "-" : r["department"].ToString()
                };
            return entry;
        }
    }
}
