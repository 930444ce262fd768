/*
 * Reads and writes work schedule rows in the work_schedules table, using a fresh connection from
 * DatabaseManager.GetConnection on each call. Every read goes through Map, which turns a row into
 * a WorkSchedule, and both writes go through AddParams, which turns a schedule back into command
 * parameters. Insert and Update clear the default flag on every row, on the same connection,
 * before writing a schedule marked as default, so that schedule ends up as the one flagged row.
 * GetById and GetDefault return null when no row matches.
 */
using MySql.Data.MySqlClient;
using PayrollApp.Models;
using System;
using System.Collections.Generic;

namespace PayrollApp.Data
{
    public class ScheduleRepository
    {
        public List<WorkSchedule> GetAll()
        {
            var list = new List<WorkSchedule>();
            using var conn = DatabaseManager.GetConnection();
            // is_default sorts 1 before 0, so default rows come first and the rest follow in name
            // order.
            using var cmd = new MySqlCommand("SELECT * FROM work_schedules ORDER BY is_default DESC, name;", conn);
            using var r = cmd.ExecuteReader();
            while (r.Read()) list.Add(Map(r));
            return list;
        }

        public WorkSchedule GetById(int id)
        {
            using var conn = DatabaseManager.GetConnection();
            using var cmd = new MySqlCommand("SELECT * FROM work_schedules WHERE id=@id;", conn);
            cmd.Parameters.AddWithValue("@id", id);
            using var r = cmd.ExecuteReader();
            // Read returns false when no row has this id, so the result is null rather than an
            // exception, and callers must check for it.
            return r.Read() ? Map(r) : null;
        }

        public WorkSchedule GetDefault()
        {
            using var conn = DatabaseManager.GetConnection();
            // LIMIT 1 takes a single row even if several are flagged, and the result is null when
            // none is.
            using var cmd = new MySqlCommand("SELECT * FROM work_schedules WHERE is_default=1 LIMIT 1;", conn);
            using var r = cmd.ExecuteReader();
            return r.Read() ? Map(r) : null;
        }

        public int Insert(WorkSchedule s)
        {
            using var conn = DatabaseManager.GetConnection();
            // Because ClearDefault runs first, the new row's @def of 1 leaves it as the only row
            // with is_default=1.
            if (s.IsDefault) ClearDefault(conn);

            // The INSERT yields no result set, so ExecuteScalar returns the value of the trailing
            // SELECT LAST_INSERT_ID(), which is the id MySQL just assigned to the new row.
            using var cmd = new MySqlCommand(@"
                INSERT INTO work_schedules
                    (name,description,works_monday,works_tuesday,works_wednesday,
                     works_thursday,works_friday,works_saturday,works_sunday,
                     shift_type,shift1_start,shift1_end,shift2_start,shift2_end,
                     break_minutes,is_default)
                VALUES
                    (@n,@d,@mon,@tue,@wed,@thu,@fri,@sat,@sun,
                     @stype,@s1s,@s1e,@s2s,@s2e,@brk,@def);
                SELECT LAST_INSERT_ID();", conn);
            AddParams(cmd, s);
            return Convert.ToInt32(cmd.ExecuteScalar());
        }

        public void Update(WorkSchedule s)
        {
            using var conn = DatabaseManager.GetConnection();
            // Clearing every flag also clears this row's own flag, and the UPDATE then sets it
            // back to 1. When IsDefault is false nothing is cleared, so saving the current default
            // with IsDefault false leaves no default row and GetDefault returns null.
            if (s.IsDefault) ClearDefault(conn);

            using var cmd = new MySqlCommand(@"
                    UPDATE work_schedules SET
                        name=@n,description=@d,
                        works_monday=@mon,works_tuesday=@tue,works_wednesday=@wed,
                        works_thursday=@thu,works_friday=@fri,works_saturday=@sat,works_sunday=@sun,
                        shift_type=@stype,shift1_start=@s1s,shift1_end=@s1e,
                        shift2_start=@s2s,shift2_end=@s2e,
                        break_minutes=@brk,is_default=@def
                    WHERE id=@id;", conn);
            AddParams(cmd, s);
            // @id is added here because AddParams covers only the non-key columns that Insert also
            // uses.
            cmd.Parameters.AddWithValue("@id", s.Id);
            cmd.ExecuteNonQuery();
        }

        public void Delete(int id)
        {
            using var conn = DatabaseManager.GetConnection();
            using var cmd = new MySqlCommand("DELETE FROM work_schedules WHERE id=@id;", conn);
            cmd.Parameters.AddWithValue("@id", id);
            // An id that matches no row affects nothing and raises no error.
            cmd.ExecuteNonQuery();
        }

        /// <summary>
        /// Takes the caller's connection so the reset and the write that follows run on the same
        /// connection.
        /// </summary>
        private void ClearDefault(MySqlConnection conn)
        {
            using var cmd = new MySqlCommand("UPDATE work_schedules SET is_default=0;", conn);
            cmd.ExecuteNonQuery();
        }

        /// <summary>
        /// Booleans are sent as 1 or 0 and ShiftType as its integer value, matching what Map reads
        /// back.
        /// </summary>
        private static void AddParams(MySqlCommand cmd, WorkSchedule s)
        {
            cmd.Parameters.AddWithValue("@n", s.Name);
            cmd.Parameters.AddWithValue("@d", s.Description);
            cmd.Parameters.AddWithValue("@mon", s.WorksMonday ? 1 : 0);
            cmd.Parameters.AddWithValue("@tue", s.WorksTuesday ? 1 : 0);
            cmd.Parameters.AddWithValue("@wed", s.WorksWednesday ? 1 : 0);
            cmd.Parameters.AddWithValue("@thu", s.WorksThursday ? 1 : 0);
            cmd.Parameters.AddWithValue("@fri", s.WorksFriday ? 1 : 0);
            cmd.Parameters.AddWithValue("@sat", s.WorksSaturday ? 1 : 0);
            cmd.Parameters.AddWithValue("@sun", s.WorksSunday ? 1 : 0);
            cmd.Parameters.AddWithValue("@stype", (int)s.ShiftType);
            // Times are sent as 24-hour text, for example 8 hours 30 minutes becomes "08:30:00",
            // which TimeSpan.Parse in Map reads back to the same value.
            cmd.Parameters.AddWithValue("@s1s", s.Shift1Start.ToString(@"hh\:mm\:ss"));
            cmd.Parameters.AddWithValue("@s1e", s.Shift1End.ToString(@"hh\:mm\:ss"));
            cmd.Parameters.AddWithValue("@s2s", s.Shift2Start.ToString(@"hh\:mm\:ss"));
            cmd.Parameters.AddWithValue("@s2e", s.Shift2End.ToString(@"hh\:mm\:ss"));
            cmd.Parameters.AddWithValue("@brk", s.BreakMinutes);
            cmd.Parameters.AddWithValue("@def", s.IsDefault ? 1 : 0);
        }

        /// <summary>
        /// A NULL name or description arrives as DBNull, whose ToString gives an empty string.
        /// Convert.ToBoolean turns any non-zero flag into true, and TimeSpan.Parse throws on time
        /// text it cannot read.
        /// </summary>
        private static WorkSchedule Map(MySqlDataReader r) => new WorkSchedule
        {
            Id = r.GetInt32("id"),
            Name = r["name"]?.ToString(),
            Description = r["description"]?.ToString(),
            WorksMonday = Convert.ToBoolean(r["works_monday"]),
            WorksTuesday = Convert.ToBoolean(r["works_tuesday"]),
            WorksWednesday = Convert.ToBoolean(r["works_wednesday"]),
            WorksThursday = Convert.ToBoolean(r["works_thursday"]),
            WorksFriday = Convert.ToBoolean(r["works_friday"]),
            WorksSaturday = Convert.ToBoolean(r["works_saturday"]),
            WorksSunday = Convert.ToBoolean(r["works_sunday"]),
            ShiftType = (ShiftType)Convert.ToInt32(r["shift_type"]),
            Shift1Start = TimeSpan.Parse(r["shift1_start"].ToString()),
            Shift1End = TimeSpan.Parse(r["shift1_end"].ToString()),
            Shift2Start = TimeSpan.Parse(r["shift2_start"].ToString()),
            Shift2End = TimeSpan.Parse(r["shift2_end"].ToString()),
            BreakMinutes = Convert.ToInt32(r["break_minutes"]),
            IsDefault = Convert.ToBoolean(r["is_default"]),
        };
    }
}
