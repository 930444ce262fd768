/*
 * Loads, adds, changes and removes rows of employee_eosb_items, each a named amount with a
 * description tied to one employee. Every method opens and disposes its own connection, so no
 * state is kept between calls, and reads go through Map.
 */
using System;
using System.Collections.Generic;
using System.Data;
using MySql.Data.MySqlClient;
using PayrollApp.Models;

namespace PayrollApp.Data;

public class EosbRepository
{
    public List<EosbItem> GetByEmployee(int employeeId)
    {
        var list = new List<EosbItem>();
        using var conn = DatabaseManager.GetConnection();
        using var cmd  = new MySqlCommand(
            "SELECT * FROM employee_eosb_items WHERE employee_id = @eid ORDER BY id;", conn);
        cmd.Parameters.AddWithValue("@eid", employeeId);
        using var r = cmd.ExecuteReader();
        while (r.Read()) list.Add(Map(r));
        return list;
    }

    public int Insert(EosbItem item)
    {
        using var conn = DatabaseManager.GetConnection();
        // ExecuteScalar yields the id from the trailing SELECT, the first statement that returns a
        // row.
        using var cmd  = new MySqlCommand(@"
                INSERT INTO employee_eosb_items (employee_id, custom_name, description, amount)
                VALUES (@eid, @name, @desc, @amount);
                SELECT LAST_INSERT_ID();", conn);
        cmd.Parameters.AddWithValue("@eid",    item.EmployeeId);
        // Null text fields are written as empty strings, here and in Update, so these two columns
        // get no NULLs from this class.
        cmd.Parameters.AddWithValue("@name",   item.CustomName ?? "");
        cmd.Parameters.AddWithValue("@desc",   item.Description ?? "");
        cmd.Parameters.AddWithValue("@amount", item.Amount);
        return Convert.ToInt32(cmd.ExecuteScalar());
    }

    public void Update(EosbItem item)
    {
        using var conn = DatabaseManager.GetConnection();
        // Only the name, description and amount change; employee_id stays as inserted.
        using var cmd  = new MySqlCommand(@"
                UPDATE employee_eosb_items
                SET custom_name=@name, description=@desc, amount=@amount
                WHERE id=@id;", conn);
        cmd.Parameters.AddWithValue("@name",   item.CustomName ?? "");
        cmd.Parameters.AddWithValue("@desc",   item.Description ?? "");
        cmd.Parameters.AddWithValue("@amount", item.Amount);
        cmd.Parameters.AddWithValue("@id",     item.Id);
        cmd.ExecuteNonQuery();
    }

    public void Delete(int id)
    {
        using var conn = DatabaseManager.GetConnection();
        using var cmd  = new MySqlCommand("DELETE FROM employee_eosb_items WHERE id=@id;", conn);
        cmd.Parameters.AddWithValue("@id", id);
        cmd.ExecuteNonQuery();
    }

    /// <summary>
    /// A NULL column arrives as DBNull, whose ToString is empty, so CustomName and Description end
    /// up empty strings either way.
    /// </summary>
    private static EosbItem Map(MySqlDataReader r) => new()
    {
        Id          = r.GetInt32("id"),
        EmployeeId  = Convert.ToInt32(r["employee_id"]),
        CustomName  = r["custom_name"]?.ToString() ?? "",
        Description = r["description"]?.ToString() ?? "",
        Amount      = Convert.ToDecimal(r["amount"]),
    };
}
