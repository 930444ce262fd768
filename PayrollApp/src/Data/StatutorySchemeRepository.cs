/*
 * Reads and writes rows of statutory_schemes, each holding an authority name, a description,
 * employee and employer rates, an active flag and a sort position. GetAll maps rows through Map in
 * sort_order then authority_name order, optionally keeping only active rows. Insert and Update
 * share AddParams, so both bind the same columns the same way, and Update adds the id on top.
 * Every method opens and disposes its own connection.
 */
using System;
using System.Collections.Generic;
using MySql.Data.MySqlClient;
using PayrollApp.Models;

namespace PayrollApp.Data
{
    public class StatutorySchemeRepository
    {
        public List<StatutoryScheme> GetAll(bool activeOnly = false)
        {
            var result = new List<StatutoryScheme>();
            using var conn = DatabaseManager.GetConnection();
            // Only fixed text is concatenated here, so activeOnly just toggles the WHERE clause.
            // Rows with equal sort_order fall back to alphabetical order by authority_name.
            using var cmd  = new MySqlCommand(
                "SELECT * FROM statutory_schemes" +
                (activeOnly ? " WHERE is_active = 1" : "") +
                " ORDER BY sort_order, authority_name;", conn);
            using var r = cmd.ExecuteReader();
            while (r.Read()) result.Add(Map(r));
            return result;
        }

        public int Insert(StatutoryScheme s)
        {
            using var conn = DatabaseManager.GetConnection();
            // Both statements run in one command on the same connection. ExecuteScalar returns the
            // first column of the first row produced, which is the LAST_INSERT_ID() value: the
            // auto-increment id of this insert.
            using var cmd  = new MySqlCommand(@"
                INSERT INTO statutory_schemes
                    (authority_name, description, employee_rate, employer_rate, is_active, sort_order)
                VALUES (@name, @desc, @empRate, @emplRate, @active, @sort);
                SELECT LAST_INSERT_ID();", conn);
            AddParams(cmd, s);
            // The returned id is converted to int. s.Id itself is left unchanged, so callers must
            // use the return value.
            return Convert.ToInt32(cmd.ExecuteScalar());
        }

        public void Update(StatutoryScheme s)
        {
            using var conn = DatabaseManager.GetConnection();
            using var cmd  = new MySqlCommand(@"
                UPDATE statutory_schemes SET
                    authority_name=@name, description=@desc,
                    employee_rate=@empRate, employer_rate=@emplRate,
                    is_active=@active, sort_order=@sort
                WHERE id=@id;", conn);
            AddParams(cmd, s);
            // @id is bound only for the WHERE clause. An id that matches no row updates nothing
            // and raises no error.
            cmd.Parameters.AddWithValue("@id", s.Id);
            cmd.ExecuteNonQuery();
        }

        public void Delete(int id)
        {
            using var conn = DatabaseManager.GetConnection();
            using var cmd  = new MySqlCommand("DELETE FROM statutory_schemes WHERE id=@id;", conn);
            cmd.Parameters.AddWithValue("@id", id);
            // A missing id affects zero rows and does not throw.
            cmd.ExecuteNonQuery();
        }

        private static void AddParams(MySqlCommand cmd, StatutoryScheme s)
        {
            cmd.Parameters.AddWithValue("@name",    s.AuthorityName ?? "");
            cmd.Parameters.AddWithValue("@desc",    s.Description   ?? "");
            cmd.Parameters.AddWithValue("@empRate", s.EmployeeRate);
            cmd.Parameters.AddWithValue("@emplRate",s.EmployerRate);
            // The flag is stored as 1 or 0 so that GetAll's is_active = 1 filter matches active
            // schemes.
            cmd.Parameters.AddWithValue("@active",  s.IsActive ? 1 : 0);
            cmd.Parameters.AddWithValue("@sort",    s.SortOrder);
        }

        private static StatutoryScheme Map(MySqlDataReader r) => new()
        {
            Id            = r.GetInt32("id"),
            AuthorityName = r["authority_name"]?.ToString() ?? "",
            Description   = r["description"]?.ToString()    ?? "",
            EmployeeRate  = Convert.ToDecimal(r["employee_rate"]),
            EmployerRate  = Convert.ToDecimal(r["employer_rate"]),
            IsActive      = Convert.ToBoolean(r["is_active"]),
            SortOrder     = Convert.ToInt32(r["sort_order"])
        };
    }
}
