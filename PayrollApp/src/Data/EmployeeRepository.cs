/*
 * Reads and writes rows of the MySQL employees table, each public method taking its own connection
 * from DatabaseManager.GetConnection and disposing it, the command and any reader when it returns.
 * The three read methods share one SELECT that left-joins work_schedules for a schedule name and
 * pass each row to Map. Insert and Update bind their values through the shared AddParams, so both
 * SQL texts must use its parameter names. Delete only clears is_active, which GetAll and
 * GetByUsername filter on.
 */
using MySql.Data.MySqlClient;
using PayrollApp.Models;
using System;
using System.Collections.Generic;

namespace PayrollApp.Data
{
    public class EmployeeRepository
    {
        // ── جلب الكل ──────────────────────────────────────────
        public List<Employee> GetAll(bool includeInactive = false)
        {
            var list = new List<Employee>();
            using var conn = DatabaseManager.GetConnection();
            // نستخدم SELECT * ثم نمرر الأعمدة للـ Map بأمان
            string where = includeInactive ? "" : "WHERE e.is_active = 1 ";
            string sql = $@"
                SELECT e.*, ws.name AS schedule_name
                FROM employees e
                LEFT JOIN work_schedules ws ON e.work_schedule_id = ws.id
                {where}ORDER BY e.full_name;";

            using var cmd    = new MySqlCommand(sql, conn);
            using var reader = cmd.ExecuteReader();
            while (reader.Read()) list.Add(Map(reader));
            return list;
        }

        // ── جلب موظف بالـ ID ──────────────────────────────────
        public Employee? GetById(int id)
        {
            using var conn = DatabaseManager.GetConnection();
            using var cmd  = new MySqlCommand(
                @"SELECT e.*, ws.name AS schedule_name
                  FROM employees e
                  LEFT JOIN work_schedules ws ON e.work_schedule_id = ws.id
                  WHERE e.id = @id;", conn);
            cmd.Parameters.AddWithValue("@id", id);
            using var r = cmd.ExecuteReader();
            // Null when no row has this id. There is no is_active filter here, so an employee
            // deactivated by Delete is still returned.
            return r.Read() ? Map(r) : null;
        }

        // ── جلب بالـ username (للمصادقة) ─────────────────────
        public Employee? GetByUsername(string username)
        {
            using var conn = DatabaseManager.GetConnection();
            using var cmd  = new MySqlCommand(
                @"SELECT e.*, ws.name AS schedule_name
                  FROM employees e
                  LEFT JOIN work_schedules ws ON e.work_schedule_id = ws.id
                  WHERE e.username = @u AND e.is_active = 1;", conn);
            // Because the query also requires is_active = 1, a deactivated account and an unknown
            // username both give null. If several active rows share a username, only the first row
            // read is mapped.
            cmd.Parameters.AddWithValue("@u", username);
            using var r = cmd.ExecuteReader();
            return r.Read() ? Map(r) : null;
        }

        // ── إضافة ─────────────────────────────────────────────
        public int Insert(Employee e)
        {
            using var conn = DatabaseManager.GetConnection();
            // INSERT and SELECT LAST_INSERT_ID() run as one batch on this connection. The INSERT
            // returns no result set, so ExecuteScalar yields the id generated for the new row,
            // which becomes the return value; e.Id is not read.
            using var cmd  = new MySqlCommand(@"
                INSERT INTO employees
                    (employee_code, full_name, national_id, nationality,
                     department, position, phone, email,
                     pay_type, hourly_rate, monthly_salary, overtime_multiplier,
                     work_schedule_id, grace_period_minutes,
                     annual_leave_entitlement, sick_leave_entitlement,
                     late_deduction_per_minute, early_leave_deduction_per_minute,
                     is_active, hire_date, termination_date,
                     username, password_hash, role)
                VALUES
                    (@code,@name,@natId,@natl,
                     @dept,@pos,@phone,@email,
                     @payType,@hourly,@monthly,@ot,
                     @schedId,@grace,
                     @annEnt,@sickEnt,
                     @lateDed,@earlyDed,
                     @active,@hire,@term,
                     @user,@pass,@role);
                SELECT LAST_INSERT_ID();", conn);
            AddParams(cmd, e);
            return Convert.ToInt32(cmd.ExecuteScalar());
        }

        // ── تحديث ─────────────────────────────────────────────
        public void Update(Employee e)
        {
            using var conn = DatabaseManager.GetConnection();
            using var cmd  = new MySqlCommand(@"
                UPDATE employees SET
                    employee_code=@code, full_name=@name,
                    national_id=@natId, nationality=@natl,
                    department=@dept, position=@pos,
                    phone=@phone, email=@email,
                    pay_type=@payType, hourly_rate=@hourly, monthly_salary=@monthly,
                    overtime_multiplier=@ot, work_schedule_id=@schedId,
                    grace_period_minutes=@grace,
                    annual_leave_entitlement=@annEnt,
                    sick_leave_entitlement=@sickEnt,
                    late_deduction_per_minute=@lateDed,
                    early_leave_deduction_per_minute=@earlyDed,
                    is_active=@active, hire_date=@hire, termination_date=@term,
                    username=@user, password_hash=@pass, role=@role
                WHERE id=@id;", conn);
            // Every column is written from e, so the caller must pass an Employee holding all
            // current values, PasswordHash and IsActive included. Whatever e holds replaces the
            // stored value, even where it was left unset.
            AddParams(cmd, e);
            // @id is bound after AddParams since only UPDATE needs it. If no row has e.Id, nothing
            // changes and no error is raised.
            cmd.Parameters.AddWithValue("@id", e.Id);
            cmd.ExecuteNonQuery();
        }

        // ── حذف ناعم ──────────────────────────────────────────
        public void Delete(int id)
        {
            // The row stays, so payroll entries joined to it still resolve and GetById still finds
            // it. Saving it through Update with IsActive true makes it active again.
            using var conn = DatabaseManager.GetConnection();
            using var cmd  = new MySqlCommand(
                "UPDATE employees SET is_active=0 WHERE id=@id;", conn);
            cmd.Parameters.AddWithValue("@id", id);
            cmd.ExecuteNonQuery();
        }

        // ── التحقق من تكرار الكود ─────────────────────────────
        public bool EmployeeCodeExists(string code, int excludeId = 0)
        {
            using var conn = DatabaseManager.GetConnection();
            using var cmd  = new MySqlCommand(
                "SELECT COUNT(*) FROM employees WHERE employee_code=@c AND id<>@ex;", conn);
            cmd.Parameters.AddWithValue("@c", code);
            cmd.Parameters.AddWithValue("@ex", excludeId);
            // COUNT(*) comes back from MySQL as a 64-bit integer, hence the cast to long.
            // excludeId keeps an edit from matching its own row: if code E1 belongs to id 7, (E1,
            // 7) counts 0 and returns false, while (E1, 0) counts 1 and returns true.
            return (long)cmd.ExecuteScalar()! > 0;
        }

        /// <summary>
        /// Enums are bound as their int values and IsActive as 1 or 0. A null WorkScheduleId or
        /// TerminationDate becomes DBNull, and the remaining values go in as e holds them.
        /// </summary>
        private static void AddParams(MySqlCommand cmd, Employee e)
        {
            cmd.Parameters.AddWithValue("@code",      e.EmployeeCode);
            cmd.Parameters.AddWithValue("@name",      e.FullName);
            // National ID: NULL إذا فارغ
            cmd.Parameters.AddWithValue("@natId",
                string.IsNullOrWhiteSpace(e.NationalId) ? (object)DBNull.Value : e.NationalId.Trim());
            // Nationality follows the same rule as the national id: blank or whitespace-only
            // becomes NULL, and anything else is trimmed, so ' X ' is stored as 'X'.
            cmd.Parameters.AddWithValue("@natl",
                string.IsNullOrWhiteSpace(e.Nationality) ? (object)DBNull.Value : e.Nationality.Trim());
            cmd.Parameters.AddWithValue("@dept",      e.Department);
            cmd.Parameters.AddWithValue("@pos",       e.Position);
            cmd.Parameters.AddWithValue("@phone",     e.Phone);
            cmd.Parameters.AddWithValue("@email",     e.Email);
            cmd.Parameters.AddWithValue("@payType",   (int)e.PayType);
            cmd.Parameters.AddWithValue("@hourly",    e.HourlyRate);
            cmd.Parameters.AddWithValue("@monthly",   e.MonthlySalary);
            cmd.Parameters.AddWithValue("@ot",        e.OvertimeMultiplier);
            cmd.Parameters.AddWithValue("@schedId",
                e.WorkScheduleId.HasValue ? (object)e.WorkScheduleId.Value : DBNull.Value);
            cmd.Parameters.AddWithValue("@grace",     e.GracePeriodMinutes);
            cmd.Parameters.AddWithValue("@annEnt",    e.AnnualLeaveEntitlement);
            cmd.Parameters.AddWithValue("@sickEnt",   e.SickLeaveEntitlement);
            cmd.Parameters.AddWithValue("@lateDed",   e.LateDeductionPerMinute);
            cmd.Parameters.AddWithValue("@earlyDed",  e.EarlyLeaveDeductionPerMinute);
            cmd.Parameters.AddWithValue("@active",    e.IsActive ? 1 : 0);
            cmd.Parameters.AddWithValue("@hire",      e.HireDate);
            cmd.Parameters.AddWithValue("@term",
                e.TerminationDate.HasValue ? (object)e.TerminationDate.Value : DBNull.Value);
            cmd.Parameters.AddWithValue("@user",      e.Username);
            cmd.Parameters.AddWithValue("@pass",      e.PasswordHash);
            cmd.Parameters.AddWithValue("@role",      (int)e.Role);
        }

        // ── مساعد: Map Row → Employee ──────────────────────────
        // يتعامل مع وجود أو عدم وجود الأعمدة الجديدة (للتوافق مع قواعد بيانات قديمة)
        private static Employee Map(MySqlDataReader r)
        {
            // Text columns go through the indexer and ToString. A SQL NULL arrives as
            // DBNull.Value, not null, so the ?. does not stop and the property gets an empty
            // string. The numeric, boolean and date columns here go through Convert, which throws
            // on DBNull, so those columns must hold values; only work_schedule_id and
            // termination_date are checked for NULL first.
            var emp = new Employee
            {
                Id                           = r.GetInt32("id"),
                EmployeeCode                 = r["employee_code"]?.ToString(),
                FullName                     = r["full_name"]?.ToString(),
                Department                   = r["department"]?.ToString(),
                Position                     = r["position"]?.ToString(),
                Phone                        = r["phone"]?.ToString(),
                Email                        = r["email"]?.ToString(),
                PayType                      = (PayType)Convert.ToInt32(r["pay_type"]),
                HourlyRate                   = Convert.ToDecimal(r["hourly_rate"]),
                MonthlySalary                = Convert.ToDecimal(r["monthly_salary"]),
                OvertimeMultiplier           = Convert.ToDecimal(r["overtime_multiplier"]),
                WorkScheduleId               = r["work_schedule_id"] != DBNull.Value
                                               ? Convert.ToInt32(r["work_schedule_id"])
                                               : null,
                GracePeriodMinutes           = Convert.ToInt32(r["grace_period_minutes"]),
                LateDeductionPerMinute       = Convert.ToDecimal(r["late_deduction_per_minute"]),
                EarlyLeaveDeductionPerMinute = Convert.ToDecimal(r["early_leave_deduction_per_minute"]),
                IsActive                     = Convert.ToBoolean(r["is_active"]),
                HireDate                     = Convert.ToDateTime(r["hire_date"]),
                TerminationDate              = r["termination_date"] != DBNull.Value
                                               ? Convert.ToDateTime(r["termination_date"])
                                               : null,
                Username                     = r["username"]?.ToString(),
                PasswordHash                 = r["password_hash"]?.ToString(),
                Role                         = (UserRole)Convert.ToInt32(r["role"])
            };

            // أعمدة اختيارية
            try { emp.NationalId              = r["national_id"]?.ToString(); }
            catch { /* العمود غير موجود في قواعد البيانات القديمة */ }
            try { emp.Nationality             = r["nationality"]?.ToString(); }
            catch { }
            // A column the reader lacks makes the indexer throw, and a NULL entitlement makes
            // Convert.ToDecimal throw. In both cases the catch leaves the property at the value
            // Employee starts with, and mapping goes on with the next column.
            try { emp.AnnualLeaveEntitlement  = Convert.ToDecimal(r["annual_leave_entitlement"]); }
            catch { }
            try { emp.SickLeaveEntitlement    = Convert.ToDecimal(r["sick_leave_entitlement"]); }
            catch { }
            // WorkSchedule is built only when the employee has a schedule id and the joined name
            // is not NULL. For example, work_schedule_id 3 with no matching work_schedules row
            // leaves WorkSchedule unset while WorkScheduleId stays 3. Only Id and Name are filled.
            if (emp.WorkScheduleId.HasValue && r["schedule_name"] != DBNull.Value)
                emp.WorkSchedule = new WorkSchedule { Id = emp.WorkScheduleId!.Value, Name = r["schedule_name"].ToString()! };

            return emp;
        }
    }
}
