/*
 * Reads, adds, changes and removes rows of employee_compensations for one employee, and sums their
 * amounts by type. Each public method opens its own connection from DatabaseManager.GetConnection
 * and disposes it on return, so the class holds no state and calls may come in any order. Insert
 * and Update share AddParams to bind values, and reads turn each row into an EmployeeCompensation
 * through Map.
 */
using System;
using System.Collections.Generic;
using System.Data;
using MySql.Data.MySqlClient;
using PayrollApp.Models;

namespace PayrollApp.Data;

public class CompensationRepository
{
    public List<EmployeeCompensation> GetByEmployee(int employeeId)
    {
        var list = new List<EmployeeCompensation>();
        using var conn = DatabaseManager.GetConnection();
        // Rows come back grouped by the stored numeric type and then by category, not in insertion
        // order.
        using var cmd  = new MySqlCommand(@"
                SELECT * FROM employee_compensations
                WHERE  employee_id = @eid
                ORDER  BY type, category;", conn);

        cmd.Parameters.AddWithValue("@eid", employeeId);
        using var r = cmd.ExecuteReader();
        while (r.Read()) list.Add(Map(r));
        return list;
    }

    public int Insert(EmployeeCompensation c)
    {
        using var conn = DatabaseManager.GetConnection();
        // Both statements run in one command on one connection, which LAST_INSERT_ID needs because
        // it reports the id generated on the current connection; ExecuteScalar passes over the
        // INSERT, which returns no rows, and reads the new id.
        using var cmd  = new MySqlCommand(@"
                INSERT INTO employee_compensations
                    (employee_id, type, category, custom_name, amount)
                VALUES (@eid, @type, @cat, @name, @amount);
                SELECT LAST_INSERT_ID();", conn);

        AddParams(cmd, c);
        return Convert.ToInt32(cmd.ExecuteScalar());
    }

    public void Update(EmployeeCompensation c)
    {
        using var conn = DatabaseManager.GetConnection();
        // The SET list leaves employee_id alone, so the @eid value bound by AddParams has no
        // effect and a row keeps its employee.
        using var cmd  = new MySqlCommand(@"
                UPDATE employee_compensations
                SET    type=@type, category=@cat, custom_name=@name, amount=@amount
                WHERE  id=@id;", conn);

        AddParams(cmd, c);
        cmd.Parameters.AddWithValue("@id", c.Id);
        cmd.ExecuteNonQuery();
    }

    public void Delete(int id)
    {
        using var conn = DatabaseManager.GetConnection();
        using var cmd  = new MySqlCommand("DELETE FROM employee_compensations WHERE id=@id;", conn);
        cmd.Parameters.AddWithValue("@id", id);
        cmd.ExecuteNonQuery();
    }

    /// <summary>Sum of allowances (type=0).</summary>
    public decimal GetTotalAllowances(int employeeId)
    {
        using var conn = DatabaseManager.GetConnection();
        // COALESCE turns the NULL that SUM gives over zero rows into 0, so an employee with no
        // allowances yields 0 instead of a DBNull that Convert.ToDecimal would reject.
        using var cmd  = new MySqlCommand(@"
                SELECT COALESCE(SUM(amount), 0)
                FROM   employee_compensations
                WHERE  employee_id=@eid AND type=0;", conn);
        cmd.Parameters.AddWithValue("@eid", employeeId);
        return Convert.ToDecimal(cmd.ExecuteScalar());
    }

    /// <summary>Sum of deductions (type=1).</summary>
    public decimal GetTotalDeductions(int employeeId)
    {
        using var conn = DatabaseManager.GetConnection();
        using var cmd  = new MySqlCommand(@"
                SELECT COALESCE(SUM(amount), 0)
                FROM   employee_compensations
                WHERE  employee_id=@eid AND type=1;", conn);
        cmd.Parameters.AddWithValue("@eid", employeeId);
        return Convert.ToDecimal(cmd.ExecuteScalar());
    }

    // ── Helpers ───────────────────────────────────────────────────────────

    private static void AddParams(MySqlCommand cmd, EmployeeCompensation c)
    {
        cmd.Parameters.AddWithValue("@eid",    c.EmployeeId);
        // Enums are stored as their integer values, which is what the numeric type filters in the
        // two total queries compare against.
        cmd.Parameters.AddWithValue("@type",   (int)c.Type);
        cmd.Parameters.AddWithValue("@cat",    (int)c.Category);
        cmd.Parameters.AddWithValue("@name",   c.CustomName ?? "");
        cmd.Parameters.AddWithValue("@amount", c.Amount);
    }

    /// <summary>
    /// The reader returns DBNull, not null, for a NULL column, so the ?. in the CustomName line
    /// does not fire there and DBNull's ToString gives an empty string.
    /// </summary>
    private static EmployeeCompensation Map(MySqlDataReader r) => new()
    {
        Id          = r.GetInt32("id"),
        EmployeeId  = Convert.ToInt32(r["employee_id"]),
        Type        = (CompensationType)Convert.ToInt32(r["type"]),
        Category    = (CompensationCategory)Convert.ToInt32(r["category"]),
        CustomName  = r["custom_name"]?.ToString(),
        Amount      = Convert.ToDecimal(r["amount"]),
    };
}
