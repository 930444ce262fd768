/*
 * Keeps employee leave requests and yearly leave balances in employee_leaves and leave_balances,
 * and moves a request through approval, rejection or cancellation. Leave reads join employees so
 * MapLeave can attach a small Employee with name and code. Approve and Cancel adjust the balance
 * row for the year the leave starts in and then write the request back through Update; the balance
 * is saved first and the request second, each on its own connection. Each method opens and
 * disposes its own connection, and the class keeps no state of its own.
 */
using System;
using System.Collections.Generic;
using System.Data;
using MySql.Data.MySqlClient;
using PayrollApp.Models;

namespace PayrollApp.Data;

public class LeaveRepository
{
    // ── Leaves ───────────────────────────────────────────────────────────

    public List<EmployeeLeave> GetByEmployee(int employeeId)
    {
        var list = new List<EmployeeLeave>();
        using var conn = DatabaseManager.GetConnection();
        // The inner join drops any leave whose employee row is missing; the latest start date
        // comes first.
        using var cmd  = new MySqlCommand(@"
                SELECT l.*, e.full_name, e.employee_code
                FROM   employee_leaves l
                JOIN   employees e ON l.employee_id = e.id
                WHERE  l.employee_id = @eid
                ORDER  BY l.start_date DESC;", conn);

        cmd.Parameters.AddWithValue("@eid", employeeId);
        using var r = cmd.ExecuteReader();
        while (r.Read()) list.Add(MapLeave(r));
        return list;
    }

    public List<EmployeeLeave> GetPending()
    {
        var list = new List<EmployeeLeave>();
        using var conn = DatabaseManager.GetConnection();
        // Selects rows whose stored status is 0, oldest application first.
        using var cmd  = new MySqlCommand(@"
                SELECT l.*, e.full_name, e.employee_code
                FROM   employee_leaves l
                JOIN   employees e ON l.employee_id = e.id
                WHERE  l.status = 0
                ORDER  BY l.applied_on ASC;", conn);

        using var r = cmd.ExecuteReader();
        while (r.Read()) list.Add(MapLeave(r));
        return list;
    }

    public List<EmployeeLeave> GetAll()
    {
        var list = new List<EmployeeLeave>();
        using var conn = DatabaseManager.GetConnection();
        // Every leave of every employee, most recently applied first.
        using var cmd  = new MySqlCommand(@"
                SELECT l.*, e.full_name, e.employee_code
                FROM   employee_leaves l
                JOIN   employees e ON l.employee_id = e.id
                ORDER  BY l.applied_on DESC;", conn);

        using var r = cmd.ExecuteReader();
        while (r.Read()) list.Add(MapLeave(r));
        return list;
    }

    public EmployeeLeave? GetById(int id)
    {
        using var conn = DatabaseManager.GetConnection();
        using var cmd = new MySqlCommand(@"
                SELECT l.*, e.full_name, e.employee_code
                FROM   employee_leaves l
                JOIN   employees e ON l.employee_id = e.id
                WHERE  l.id = @id;", conn);

        cmd.Parameters.AddWithValue("@id", id);
        using var r = cmd.ExecuteReader();
        // Returns null when no leave has this id; Approve, Reject and Cancel check for that and
        // return false.
        return r.Read() ? MapLeave(r) : null;
    }

    public int Insert(EmployeeLeave leave)
    {
        using var conn = DatabaseManager.GetConnection();
        using var cmd  = new MySqlCommand(@"
                INSERT INTO employee_leaves
                    (employee_id, type, status, start_date, end_date, working_days,
                     reason, notes, applied_on, approved_by, approved_on)
                VALUES
                    (@eid, @type, @status, @start, @end, @days,
                     @reason, @notes, @applied, @approvedBy, @approvedOn);
                SELECT LAST_INSERT_ID();", conn);

        // The command's second statement returns the new id through LAST_INSERT_ID on this same
        // connection.
        AddParams(cmd, leave);
        return Convert.ToInt32(cmd.ExecuteScalar());
    }

    public void Update(EmployeeLeave leave)
    {
        using var conn = DatabaseManager.GetConnection();
        // employee_id and applied_on are not in the SET list, so an update keeps the owner and
        // application time; the @eid and @applied values bound by AddParams are not referenced.
        using var cmd  = new MySqlCommand(@"
                UPDATE employee_leaves SET
                    type = @type, status = @status,
                    start_date = @start, end_date = @end, working_days = @days,
                    reason = @reason, notes = @notes,
                    approved_by = @approvedBy, approved_on = @approvedOn
                WHERE id = @id;", conn);

        AddParams(cmd, leave);
        cmd.Parameters.AddWithValue("@id", leave.Id);
        cmd.ExecuteNonQuery();
    }

    public void Delete(int id)
    {
        using var conn = DatabaseManager.GetConnection();
        using var cmd  = new MySqlCommand("DELETE FROM employee_leaves WHERE id = @id;", conn);
        cmd.Parameters.AddWithValue("@id", id);
        cmd.ExecuteNonQuery();
    }

    // ── Balances ─────────────────────────────────────────────────────────

    public List<LeaveBalance> GetBalancesByEmployee(int employeeId)
    {
        var list = new List<LeaveBalance>();
        using var conn = DatabaseManager.GetConnection();
        using var cmd  = new MySqlCommand(@"
                SELECT * FROM leave_balances
                WHERE  employee_id = @eid
                ORDER  BY year DESC;", conn);

        cmd.Parameters.AddWithValue("@eid", employeeId);
        using var r = cmd.ExecuteReader();
        while (r.Read()) list.Add(MapBalance(r));
        return list;
    }

    public LeaveBalance? GetBalance(int employeeId, int year)
    {
        using var conn = DatabaseManager.GetConnection();
        using var cmd = new MySqlCommand(@"
                SELECT * FROM leave_balances
                WHERE  employee_id = @eid AND year = @year;", conn);

        cmd.Parameters.AddWithValue("@eid",  employeeId);
        cmd.Parameters.AddWithValue("@year", year);
        using var r = cmd.ExecuteReader();
        // Only the first matching row is mapped; null means no balance row exists yet for that
        // employee and year.
        return r.Read() ? MapBalance(r) : null;
    }

    /// <summary>
    /// Returns the existing balance or creates a default one for the given year.
    /// </summary>
    public LeaveBalance GetOrCreateBalance(int employeeId, int year,
        decimal annualEntitlement = 21m, decimal sickEntitlement = 14m)
    {
        // The entitlement arguments apply only when a row is created; an existing row comes back
        // with the entitlements it already stores, e.g. a row holding 25 annual days still returns
        // 25 when called with annualEntitlement 21.
        var existing = GetBalance(employeeId, year);
        if (existing != null) return existing;

        var bal = new LeaveBalance
        {
            EmployeeId        = employeeId,
            Year              = year,
            AnnualEntitlement = annualEntitlement,
            SickEntitlement   = sickEntitlement,
        };
        // The generated id is copied onto the object so the caller can pass it straight to
        // UpdateBalance.
        bal.Id = InsertBalance(bal);
        return bal;
    }

    public int InsertBalance(LeaveBalance bal)
    {
        using var conn = DatabaseManager.GetConnection();
        // Every balance field is bound, including the used counters, so a new row starts with
        // whatever usage the object carries.
        using var cmd  = new MySqlCommand(@"
                INSERT INTO leave_balances
                    (employee_id, year, annual_entitlement, annual_used,
                     sick_entitlement, sick_used, unpaid_days)
                VALUES
                    (@eid, @year, @annEnt, @annUsed, @sickEnt, @sickUsed, @unpaid);
                SELECT LAST_INSERT_ID();", conn);

        AddBalanceParams(cmd, bal);
        return Convert.ToInt32(cmd.ExecuteScalar());
    }

    public void UpdateBalance(LeaveBalance bal)
    {
        using var conn = DatabaseManager.GetConnection();
        // employee_id and year are not updated, so a balance row stays tied to its employee and
        // year; the @eid and @year values from AddBalanceParams go unreferenced.
        using var cmd  = new MySqlCommand(@"
                UPDATE leave_balances SET
                    annual_entitlement = @annEnt,
                    annual_used        = @annUsed,
                    sick_entitlement   = @sickEnt,
                    sick_used          = @sickUsed,
                    unpaid_days        = @unpaid
                WHERE id = @id;", conn);

        AddBalanceParams(cmd, bal);
        cmd.Parameters.AddWithValue("@id", bal.Id);
        cmd.ExecuteNonQuery();
    }

    // ── Approve / Reject / Cancel ─────────────────────────────────────────

    /// <summary>Approve a leave and increment the matching balance counter.</summary>
    public bool Approve(int leaveId, string approvedBy,
        decimal annualEntitlement = 21m, decimal sickEntitlement = 14m)
    {
        // Only a pending leave can be approved; a missing id or any other status returns false and
        // writes nothing.
        var leave = GetById(leaveId);
        if (leave is null || leave.Status != LeaveStatus.Pending) return false;

        // The whole leave is charged to the year it starts in, even if it runs into the next year,
        // and the balance row for that year is created with the given entitlements if absent.
        int year = leave.StartDate.Year;
        var bal  = GetOrCreateBalance(leave.EmployeeId, year,
                                      annualEntitlement, sickEntitlement);
        // Working days add to the counter for the leave's type, e.g. an Annual leave of 5 working
        // days on a balance with AnnualUsed 3 leaves AnnualUsed at 8; types not listed leave the
        // balance unchanged, but the leave is still approved below.
        switch (leave.Type)
        {
            case LeaveType.Annual:
                bal.AnnualUsed      += leave.WorkingDays;
                break;
            case LeaveType.SickLeave:
                bal.SickUsed        += leave.WorkingDays;
                break;
            // AnnualPersonalWork leave is counted in UnpaidDays, not in AnnualUsed.
            case LeaveType.AnnualPersonalWork:
                bal.UnpaidDays      += leave.WorkingDays;
                break;
        }
        // The balance is saved before the leave's new status.
        UpdateBalance(bal);

        leave.Status     = LeaveStatus.Approved;
        leave.ApprovedBy = approvedBy;
        leave.ApprovedOn = DateTime.Now;
        Update(leave);
        return true;
    }

    public bool Reject(int leaveId, string rejectedBy, string reason)
    {
        var leave = GetById(leaveId);
        // Like Approve, only a pending leave can be rejected; balances are not touched because
        // nothing was charged.
        if (leave is null || leave.Status != LeaveStatus.Pending) return false;

        leave.Status     = LeaveStatus.Rejected;
        // The rejecter and rejection time reuse the ApprovedBy and ApprovedOn fields, and the
        // reason replaces any existing Notes.
        leave.ApprovedBy = rejectedBy;
        leave.ApprovedOn = DateTime.Now;
        leave.Notes      = reason;
        Update(leave);
        return true;
    }

    public bool Cancel(int leaveId)
    {
        var leave = GetById(leaveId);
        // Any existing leave can be cancelled, whatever its status, including one already
        // cancelled or rejected; only a missing id returns false.
        if (leave is null) return false;

        // Reverse balance if it was approved
        if (leave.Status == LeaveStatus.Approved)
        {
            int year = leave.StartDate.Year;
            // GetBalance is used, not GetOrCreateBalance: with no balance row for the start year
            // nothing is reversed and the leave is still cancelled.
            var bal  = GetBalance(leave.EmployeeId, year);
            if (bal != null)
            {
                switch (leave.Type)
                {
                    case LeaveType.Annual:
                        // Subtraction is clamped at zero, e.g. AnnualUsed 2 minus a 5-day leave
                        // gives 0, not -3.
                        bal.AnnualUsed   = Math.Max(0, bal.AnnualUsed   - leave.WorkingDays);
                        break;
                    case LeaveType.SickLeave:
                        bal.SickUsed     = Math.Max(0, bal.SickUsed     - leave.WorkingDays);
                        break;
                    case LeaveType.AnnualPersonalWork:
                        bal.UnpaidDays   = Math.Max(0, bal.UnpaidDays   - leave.WorkingDays);
                        break;
                }
                UpdateBalance(bal);
            }
        }

        // ApprovedBy and ApprovedOn keep their previous values, since Update writes them back
        // unchanged.
        leave.Status = LeaveStatus.Cancelled;
        Update(leave);
        return true;
    }

    // ── Helpers ───────────────────────────────────────────────────────────

    private static void AddParams(MySqlCommand cmd, EmployeeLeave l)
    {
        cmd.Parameters.AddWithValue("@eid",        l.EmployeeId);
        cmd.Parameters.AddWithValue("@type",       (int)l.Type);
        cmd.Parameters.AddWithValue("@status",     (int)l.Status);
        // .Date drops any time of day, so start and end are stored as whole days.
        cmd.Parameters.AddWithValue("@start",      l.StartDate.Date);
        cmd.Parameters.AddWithValue("@end",        l.EndDate.Date);
        cmd.Parameters.AddWithValue("@days",       l.WorkingDays);
        cmd.Parameters.AddWithValue("@reason",     l.Reason);
        cmd.Parameters.AddWithValue("@notes",      l.Notes);
        cmd.Parameters.AddWithValue("@applied",    l.AppliedOn);
        cmd.Parameters.AddWithValue("@approvedBy", l.ApprovedBy);
        // A missing approval time is sent as DBNull so the column stores NULL.
        cmd.Parameters.AddWithValue("@approvedOn",
            l.ApprovedOn.HasValue ? (object)l.ApprovedOn.Value : DBNull.Value);
    }

    private static void AddBalanceParams(MySqlCommand cmd, LeaveBalance b)
    {
        cmd.Parameters.AddWithValue("@eid",     b.EmployeeId);
        cmd.Parameters.AddWithValue("@year",    b.Year);
        cmd.Parameters.AddWithValue("@annEnt",  b.AnnualEntitlement);
        cmd.Parameters.AddWithValue("@annUsed", b.AnnualUsed);
        cmd.Parameters.AddWithValue("@sickEnt", b.SickEntitlement);
        cmd.Parameters.AddWithValue("@sickUsed",b.SickUsed);
        cmd.Parameters.AddWithValue("@unpaid",  b.UnpaidDays);
    }

    private static EmployeeLeave MapLeave(MySqlDataReader r)
    {
        // NULL text columns arrive as DBNull, whose ToString is empty, so Reason, Notes and
        // ApprovedBy map to empty strings; approved_on is the one field checked for DBNull and
        // becomes null.
        var leave = new EmployeeLeave
        {
            Id          = r.GetInt32("id"),
            EmployeeId  = Convert.ToInt32(r["employee_id"]),
            Type        = (LeaveType)Convert.ToInt32(r["type"]),
            Status      = (LeaveStatus)Convert.ToInt32(r["status"]),
            StartDate   = Convert.ToDateTime(r["start_date"]),
            EndDate     = Convert.ToDateTime(r["end_date"]),
            WorkingDays = Convert.ToInt32(r["working_days"]),
            Reason      = r["reason"]?.ToString(),
            Notes       = r["notes"]?.ToString(),
            AppliedOn   = Convert.ToDateTime(r["applied_on"]),
            ApprovedBy  = r["approved_by"]?.ToString(),
            ApprovedOn  = r["approved_on"] != DBNull.Value
                              ? Convert.ToDateTime(r["approved_on"]) : null,
        };

        // Populated when query includes e.full_name
        if (r["full_name"] != DBNull.Value)
        {
            // Every leave query here selects e.full_name, so the column exists; Employee is left
            // unset only when it holds NULL, and the attached object carries just the id, name and
            // code.
            leave.Employee = new Employee
            {
                Id           = leave.EmployeeId,
                FullName     = r["full_name"].ToString()!,
                EmployeeCode = r["employee_code"].ToString()!,
            };
        }
        return leave;
    }

    /// <summary>
    /// Balance counters are decimals while a leave's WorkingDays is an int, so Approve and Cancel
    /// add and subtract whole days.
    /// </summary>
    private static LeaveBalance MapBalance(MySqlDataReader r) => new()
    {
        Id                = r.GetInt32("id"),
        EmployeeId        = Convert.ToInt32(r["employee_id"]),
        Year              = Convert.ToInt32(r["year"]),
        AnnualEntitlement = Convert.ToDecimal(r["annual_entitlement"]),
        AnnualUsed        = Convert.ToDecimal(r["annual_used"]),
        SickEntitlement   = Convert.ToDecimal(r["sick_entitlement"]),
        SickUsed          = Convert.ToDecimal(r["sick_used"]),
        UnpaidDays        = Convert.ToDecimal(r["unpaid_days"]),
    };
}
