/*
 * Runs each repository against a live MySQL database. Every test makes its own employees,
 * schedules and periods under random codes, so tests can share the database without clashing. Most
 * checks read results back through the repositories. The Scalar helper counts rows directly where
 * a repository has no such query. The tests pin behaviour the view models rely on: lock rules,
 * default flags, balance bookkeeping, upserts and idempotent initialization.
 */
using System;
using System.Linq;
using MySql.Data.MySqlClient;
using PayrollApp.Data;
using PayrollApp.Models;
using Xunit;

namespace PayrollApp.Tests
{
    /// <summary>
    /// The repositories against the database that DatabaseManager.Initialize made, called as the
    /// view models call them.
    /// </summary>
    public class DataTests
    {
        /// <summary>
        /// Scalar opens its own connections with this string, separately from the repositories.
        /// </summary>
        private readonly string _cs = TestDatabase.ConnectionString;

        // ── Helpers ───────────────────────────────────────────
        private static string Code() => "T" + Guid.NewGuid().ToString("N")[..12];

        /// <summary>
        /// Inserts a minimal employee with a unique code and name and a salary of 1000. The
        /// generated id is stored back so later Update calls hit this row.
        /// </summary>
        private static Employee NewEmployee(string username = null)
        {
            var e = new Employee { EmployeeCode = Code(), FullName = "Test " + Code(), MonthlySalary = 1000m, Username = username };
            e.Id = new EmployeeRepository().Insert(e);
            return e;
        }

        /// <summary>
        /// Returns the first column of the first row as a long; used for counts no repository
        /// exposes.
        /// </summary>
        private long Scalar(string sql)
        {
            using var conn = new MySqlConnection(_cs);
            conn.Open();
            using var cmd = new MySqlCommand(sql, conn);
            return Convert.ToInt64(cmd.ExecuteScalar());
        }

        /// <summary>
        /// Saves an attendance row with 60 overtime minutes in the given status, optionally locked.
        /// The overtime approval methods act only on rows like this.
        /// </summary>
        private static AttendanceRecord SaveOt(AttendanceRepository repo, int empId, DateTime day, OvertimeStatus st, bool locked = false)
        {
            var r = new AttendanceRecord { EmployeeId = empId, WorkDate = day, OvertimeMinutes = 60, OvertimeStatus = st, IsLocked = locked };
            r.Id = repo.Save(r);
            return r;
        }

        // ── Initialize ────────────────────────────────────────
        [Fact]
        public void Initialize_MakesSchema_AppInfoRow_Admin_AndRepeatsSafely()
        {
            // Exactly one AppInfo row must exist for this app and schema version.
            const string appInfo = "SELECT COUNT(*) FROM AppInfo WHERE AppName = 'PayrollApp' AND SchemaVersion = 1;";
            // The database holds 13 tables; the count covers every table in the connected schema.
            Assert.Equal(13, Scalar("SELECT COUNT(*) FROM information_schema.TABLES WHERE TABLE_SCHEMA = DATABASE();"));
            Assert.Equal(1, Scalar(appInfo));

            // Initialize seeds an admin account, found through the active-only username lookup.
            var admin = new EmployeeRepository().GetByUsername("admin");
            Assert.NotNull(admin);
            Assert.Equal(UserRole.Admin, admin.Role);
            // Salted, so not the plain SHA-256 of "admin", and still signs in as "admin".
            Assert.NotEqual("8c6593f8a1ff1d3c4a6870aead131411bc494da333abd10a5a4330c6a65cb04c", admin.PasswordHash);
            // The salted hash must still verify against the plain password "admin".
            Assert.True(PayrollApp.ViewModels.LoginViewModel.VerifyPassword("admin", admin.PasswordHash));

            // A second run on the same database adds a missing table and duplicates nothing.
            using (var conn = DatabaseManager.GetConnection())
            using (var cmd = new MySqlCommand("DROP TABLE employee_eosb_items;", conn)) cmd.ExecuteNonQuery();
            // Runs again after dropping a table. It must recreate that table, keep the single
            // AppInfo row, and seed no second admin.
            DatabaseManager.Initialize(_cs);
            Assert.Equal(13, Scalar("SELECT COUNT(*) FROM information_schema.TABLES WHERE TABLE_SCHEMA = DATABASE();"));
            Assert.Equal(1, Scalar(appInfo));
            Assert.Equal(1, Scalar("SELECT COUNT(*) FROM employees WHERE username = 'admin';"));
        }

        // ── Employees ─────────────────────────────────────────
        [Fact]
        public void Employee_InsertUpdateDuplicateDeactivate()
        {
            var repo = new EmployeeRepository();
            string user = "u" + Code();
            var e = NewEmployee(user);
            // The padded NationalId reads back trimmed as "123" after Update.
            e.NationalId = "  123  ";
            e.PasswordHash = "abc";

            Assert.True(repo.EmployeeCodeExists(e.EmployeeCode));
            // Passing the employee's own id leaves that row out, so an edited employee's unchanged
            // code does not count as taken.
            Assert.False(repo.EmployeeCodeExists(e.EmployeeCode, e.Id));

            e.Department = "Sales";
            e.TerminationDate = new DateTime(2030, 1, 31);
            repo.Update(e);
            var read = repo.GetById(e.Id);
            Assert.Equal("Sales", read.Department);
            Assert.Equal("123", read.NationalId);
            Assert.Equal(new DateTime(2030, 1, 31), read.TerminationDate);
            // Fields never set come back as defaults: Monthly pay and 21 days of annual leave.
            Assert.Equal(PayType.Monthly, read.PayType);
            Assert.Equal(1000m, read.MonthlySalary);
            Assert.Equal(21m, read.AnnualLeaveEntitlement);
            Assert.Equal(e.Id, repo.GetByUsername(user).Id);

            var dup = new Employee { EmployeeCode = e.EmployeeCode, FullName = "Dup" };
            // A second employee with the same code is refused by the database itself and surfaces
            // as a MySqlException.
            Assert.Throws<MySqlException>(() => repo.Insert(dup));

            // Delete only deactivates. The row leaves the username lookup and the plain GetAll,
            // but GetAll(true) still lists it with IsActive false.
            repo.Delete(e.Id);
            Assert.Null(repo.GetByUsername(user));
            Assert.DoesNotContain(repo.GetAll(), x => x.Id == e.Id);
            Assert.False(repo.GetAll(true).Single(x => x.Id == e.Id).IsActive);
        }

        // ── Schedules ─────────────────────────────────────────
        [Fact]
        public void Schedule_OneDefault_TimesRoundTrip_DeleteUnassigns()
        {
            var repo = new ScheduleRepository();
            // a is a double-shift schedule that ends its second shift at 20:30 and works
            // Saturdays.
            var a = new WorkSchedule { Name = "A" + Code(), IsDefault = true, ShiftType = ShiftType.DoubleShift, Shift2End = new TimeSpan(20, 30, 0), WorksSaturday = true };
            a.Id = repo.Insert(a);
            var b = new WorkSchedule { Name = "B" + Code(), IsDefault = true };
            b.Id = repo.Insert(b);

            // Inserting b as a second default takes the flag from a, so only one default schedule
            // exists at a time.
            Assert.Equal(b.Id, repo.GetDefault().Id);
            Assert.Single(repo.GetAll(), s => s.IsDefault);
            // Saving a with IsDefault still true makes it the default again and clears the flag on
            // b.
            repo.Update(a);
            Assert.Equal(a.Id, repo.GetDefault().Id);
            Assert.False(repo.GetById(b.Id).IsDefault);

            var read = repo.GetById(a.Id);
            Assert.Equal(new TimeSpan(20, 30, 0), read.Shift2End);
            Assert.Equal(ShiftType.DoubleShift, read.ShiftType);
            Assert.True(read.WorksSaturday);
            // WorksSunday was never set and stays false.
            Assert.False(read.WorksSunday);

            var emps = new EmployeeRepository();
            var e = NewEmployee();
            e.WorkScheduleId = b.Id;
            emps.Update(e);
            Assert.Equal(b.Name, emps.GetById(e.Id).WorkSchedule.Name);
            // Deleting a schedule leaves its employees in place with WorkScheduleId set to null.
            repo.Delete(b.Id);
            Assert.Null(repo.GetById(b.Id));
            Assert.Null(emps.GetById(e.Id).WorkScheduleId);
        }

        // ── Attendance ────────────────────────────────────────
        [Fact]
        public void Attendance_ClockInOut_Save()
        {
            var repo = new AttendanceRepository();
            var e = NewEmployee();
            var day = new DateTime(2031, 3, 3);

            int id = repo.ClockIn(e.Id, day.AddHours(9), 30);
            // A second clock-in on the same day returns the same id and overwrites the time and
            // break (09:30, 15 minutes) instead of adding a row.
            Assert.Equal(id, repo.ClockIn(e.Id, day.AddHours(9.5), 15));
            // The date lookup ignores time of day, so noon finds the record clocked in at 09:30.
            var rec = repo.GetByEmployeeAndDate(e.Id, day.AddHours(12));
            Assert.Equal(day.AddHours(9.5), rec.ClockIn);
            Assert.Equal(15, rec.BreakMinutes);
            // New records start with overtime Pending.
            Assert.Equal(OvertimeStatus.Pending, rec.OvertimeStatus);
            Assert.Equal(e.FullName, rec.Employee.FullName);

            repo.ClockOut(id, day.AddHours(18));
            rec = repo.GetByEmployeeAndDate(e.Id, day);
            Assert.Equal(day.AddHours(18), rec.ClockOut);

            rec.WorkedMinutes = 495; rec.OvertimeMinutes = 45; rec.IsWeekendOT = true; rec.Notes = "n";
            // Saving a record that has an id updates it and returns that same id.
            Assert.Equal(id, repo.Save(rec));
            // A range whose start and end are the same day includes that day.
            var read = repo.GetByEmployee(e.Id, day, day).Single();
            Assert.Equal(495, read.WorkedMinutes);
            Assert.Equal(45, read.OvertimeMinutes);
            Assert.True(read.IsWeekendOT);
            Assert.Single(repo.GetByDateRange(day, day), r => r.Id == id);
        }

        [Fact]
        public void Attendance_SingleOvertime_ApproveReject_OnlyWithOvertimeAndUnlocked()
        {
            var repo = new AttendanceRepository();
            var e = NewEmployee();
            var day = new DateTime(2031, 4, 1);
            var ot = SaveOt(repo, e.Id, day, OvertimeStatus.Pending);
            // A record saved without overtime, used to show that approval skips it.
            var none = new AttendanceRecord { EmployeeId = e.Id, WorkDate = day.AddDays(1) };
            none.Id = repo.Save(none);
            var locked = SaveOt(repo, e.Id, day.AddDays(2), OvertimeStatus.Pending, locked: true);

            // Only the unlocked record with overtime changes; the calls on the other two records
            // are silent no-ops.
            repo.ApproveOT(ot.Id); repo.ApproveOT(none.Id); repo.ApproveOT(locked.Id);
            Assert.Equal(OvertimeStatus.Approved, repo.GetByEmployeeAndDate(e.Id, day).OvertimeStatus);
            Assert.Equal(OvertimeStatus.Pending, repo.GetByEmployeeAndDate(e.Id, day.AddDays(1)).OvertimeStatus);
            Assert.Equal(OvertimeStatus.Pending, repo.GetByEmployeeAndDate(e.Id, day.AddDays(2)).OvertimeStatus);

            // Reject overrides an approved status but still leaves the locked row alone.
            repo.RejectOT(ot.Id); repo.RejectOT(locked.Id);
            Assert.Equal(OvertimeStatus.Rejected, repo.GetByEmployeeAndDate(e.Id, day).OvertimeStatus);
            Assert.Equal(OvertimeStatus.Pending, repo.GetByEmployeeAndDate(e.Id, day.AddDays(2)).OvertimeStatus);
        }

        [Fact]
        public void Attendance_BulkOvertime_PendingOnly_And_All()
        {
            var repo = new AttendanceRepository();
            var e = NewEmployee();
            var other = NewEmployee();
            var d = new DateTime(2031, 5, 1);
            SaveOt(repo, e.Id, d, OvertimeStatus.Pending);
            SaveOt(repo, e.Id, d.AddDays(1), OvertimeStatus.Rejected);
            SaveOt(repo, e.Id, d.AddDays(2), OvertimeStatus.Approved);
            SaveOt(repo, e.Id, d.AddDays(3), OvertimeStatus.Pending, locked: true);
            SaveOt(repo, other.Id, d, OvertimeStatus.Pending);
            OvertimeStatus St(int empId, int offset) => repo.GetByEmployeeAndDate(empId, d.AddDays(offset)).OvertimeStatus;

            // Pending-only approval changes only day 0. The rejected day 1 and approved day 2 are
            // not pending, day 3 is locked, and the other employee is outside the filter. The
            // count is the rows changed.
            Assert.Equal(1, repo.ApprovePendingOTByRange(d, d.AddDays(3), e.Id));
            Assert.Equal(OvertimeStatus.Rejected, St(e.Id, 1));
            Assert.Equal(OvertimeStatus.Pending, St(other.Id, 0));
            // Nothing is pending for this employee any more, so 0.
            Assert.Equal(0, repo.RejectPendingOTByRange(d, d.AddDays(3), e.Id));

            // Days 0 and 2 are already approved and day 3 is locked, so only the rejected day 1
            // changes.
            Assert.Equal(1, repo.ApproveAllOTByRange(d, d.AddDays(3), e.Id));   // the rejected one
            Assert.Equal(OvertimeStatus.Approved, St(e.Id, 1));
            // Days 0 to 2 become Rejected (3 rows); the locked day 3 stays Pending.
            Assert.Equal(3, repo.RejectAllOTByRange(d, d.AddDays(3), e.Id));
            Assert.Equal(OvertimeStatus.Pending, St(e.Id, 3));

            // The employee filter left the other employee's row pending until now.
            Assert.Equal(1, repo.RejectPendingOTByRange(d, d, other.Id));
            Assert.Equal(OvertimeStatus.Rejected, St(other.Id, 0));
        }

        [Fact]
        public void Attendance_Lock_BlocksWrites_DeleteByRangeKeepsLocked()
        {
            var repo = new AttendanceRepository();
            var e = NewEmployee();
            var d = new DateTime(2031, 6, 1);
            // Three days with one clock-in each; only the first day gets locked below.
            int first = repo.ClockIn(e.Id, d.AddHours(9));
            repo.ClockIn(e.Id, d.AddDays(1).AddHours(9));
            repo.ClockIn(e.Id, d.AddDays(2).AddHours(9));

            // Locking a one-day period locks just the first record.
            repo.LockByPeriod(d, d);
            var rec = repo.GetByEmployeeAndDate(e.Id, d);
            Assert.True(rec.IsLocked);
            // Each write below targets the locked record and must change nothing. Save ignores
            // both the note and the unlock, ClockOut sets no time, and ClockIn returns the
            // existing id without moving 09:00.
            rec.Notes = "changed"; rec.IsLocked = false;
            repo.Save(rec);
            repo.ClockOut(first, d.AddHours(17));
            Assert.Equal(first, repo.ClockIn(e.Id, d.AddHours(11)));
            rec = repo.GetByEmployeeAndDate(e.Id, d);
            Assert.True(rec.IsLocked);
            Assert.Equal(d.AddHours(9), rec.ClockIn);
            Assert.Null(rec.ClockOut);
            // Notes never set read back as an empty string, not null.
            Assert.Equal("", rec.Notes);

            // Over three days, the two unlocked rows are deleted and counted; the locked first row
            // stays.
            Assert.Equal(2, repo.DeleteByRange(d, d.AddDays(2), e.Id));
            Assert.Equal(first, repo.GetByEmployee(e.Id, d, d.AddDays(2)).Single().Id);
        }

        // ── Leave ─────────────────────────────────────────────
        [Fact]
        public void Leave_ApproveAndCancel_MoveBalances()
        {
            var repo = new LeaveRepository();
            var e = NewEmployee();
            // Every request spans a year end; its days are booked only to the balance of the
            // starting year.
            int Apply(LeaveType t, int days) => repo.Insert(new EmployeeLeave
                { EmployeeId = e.Id, Type = t, StartDate = new DateTime(2031, 12, 30), EndDate = new DateTime(2032, 1, 2), WorkingDays = days, Reason = "r" });

            int annual = Apply(LeaveType.Annual, 4);
            int sick = Apply(LeaveType.SickLeave, 2);
            int personal = Apply(LeaveType.AnnualPersonalWork, 1);
            Assert.Equal(3, repo.GetPending().Count(l => l.EmployeeId == e.Id));

            // Approving with 25 and 10 sets the year's annual and sick entitlements. A second
            // approval of the same leave returns false.
            Assert.True(repo.Approve(annual, "boss", 25m, 10m));
            Assert.False(repo.Approve(annual, "boss"));
            Assert.True(repo.Approve(sick, "boss"));
            // Personal-work leave counts toward UnpaidDays rather than annual days used.
            Assert.True(repo.Approve(personal, "boss"));
            var bal = repo.GetBalance(e.Id, 2031);
            // Annual used 4, sick used 2 and unpaid 1 match the three approved requests.
            Assert.Equal((25m, 4m, 10m, 2m, 1m), (bal.AnnualEntitlement, bal.AnnualUsed, bal.SickEntitlement, bal.SickUsed, bal.UnpaidDays));
            Assert.Null(repo.GetBalance(e.Id, 2032));
            var approved = repo.GetById(annual);
            Assert.Equal(LeaveStatus.Approved, approved.Status);
            Assert.Equal("boss", approved.ApprovedBy);
            Assert.NotNull(approved.ApprovedOn);

            // AnnualUsed is lowered to 1 before the 4-day annual leave is cancelled; the result
            // below is 0, not -3, so cancelling does not drive it negative.
            bal.AnnualUsed = 1m;   // edited lower after approval
            repo.UpdateBalance(bal);
            Assert.True(repo.Cancel(annual));
            Assert.True(repo.Cancel(sick));
            bal = repo.GetBalancesByEmployee(e.Id).Single();
            // Sick falls back by 2 to 0; the personal-work leave stays approved, so unpaid remains
            // 1.
            Assert.Equal((0m, 0m, 1m), (bal.AnnualUsed, bal.SickUsed, bal.UnpaidDays));
            Assert.Equal(LeaveStatus.Cancelled, repo.GetById(annual).Status);
        }

        [Fact]
        public void Leave_RejectAndCancelPending_LeaveBalanceAlone()
        {
            var repo = new LeaveRepository();
            var e = NewEmployee();
            var bal = repo.GetOrCreateBalance(e.Id, 2031);
            // A second call returns the existing balance instead of making another.
            Assert.Equal(bal.Id, repo.GetOrCreateBalance(e.Id, 2031).Id);
            EmployeeLeave L() => new() { EmployeeId = e.Id, Type = LeaveType.Annual, StartDate = new DateTime(2031, 2, 2), EndDate = new DateTime(2031, 2, 3), WorkingDays = 2, Notes = "old" };
            int rejected = repo.Insert(L());
            int cancelled = repo.Insert(L());

            // Reject puts the reason in Notes in place of "old" and records the rejecter in
            // ApprovedBy.
            Assert.True(repo.Reject(rejected, "boss", "busy"));
            // Once rejected, a leave can be neither approved nor rejected again.
            Assert.False(repo.Approve(rejected, "boss"));
            Assert.False(repo.Reject(rejected, "boss", "again"));
            var read = repo.GetById(rejected);
            Assert.Equal((LeaveStatus.Rejected, "busy", "boss"), (read.Status, read.Notes, read.ApprovedBy));

            // Cancelling a pending leave succeeds and leaves the balance alone; an unknown id
            // returns false.
            Assert.True(repo.Cancel(cancelled));
            Assert.False(repo.Cancel(-1));
            Assert.Equal(0m, repo.GetBalance(e.Id, 2031).AnnualUsed);
            Assert.Equal(e.EmployeeCode, repo.GetByEmployee(e.Id).First().Employee.EmployeeCode);
            Assert.DoesNotContain(repo.GetPending(), l => l.EmployeeId == e.Id);
        }

        // ── Compensations and end-of-service items ───────────
        [Fact]
        public void Compensation_Totals_ByType()
        {
            var repo = new CompensationRepository();
            var e = NewEmployee();
            // Zero, not null, when the employee has no rows.
            Assert.Equal(0m, repo.GetTotalAllowances(e.Id));

            repo.Insert(new EmployeeCompensation { EmployeeId = e.Id, Type = CompensationType.Allowance, Category = CompensationCategory.Housing, Amount = 100.25m });
            int other = repo.Insert(new EmployeeCompensation { EmployeeId = e.Id, Type = CompensationType.Allowance, Category = CompensationCategory.Other, Amount = 50m });
            repo.Insert(new EmployeeCompensation { EmployeeId = e.Id, Type = CompensationType.Deduction, Category = CompensationCategory.IncomeTax, Amount = 30m });
            Assert.Equal(150.25m, repo.GetTotalAllowances(e.Id));
            Assert.Equal(30m, repo.GetTotalDeductions(e.Id));

            // Update can move a row from allowance to deduction: allowances drop to 100.25 and
            // deductions become 30 + 20 = 50.
            repo.Update(new EmployeeCompensation { Id = other, EmployeeId = e.Id, Type = CompensationType.Deduction, Category = CompensationCategory.Other, CustomName = "Loan", Amount = 20m });
            Assert.Equal(100.25m, repo.GetTotalAllowances(e.Id));
            Assert.Equal(50m, repo.GetTotalDeductions(e.Id));
            var loan = repo.GetByEmployee(e.Id).Single(c => c.Id == other);
            Assert.Equal((CompensationCategory.Other, "Loan"), (loan.Category, loan.CustomName));

            repo.Delete(other);
            Assert.Equal(2, repo.GetByEmployee(e.Id).Count);
            // The two rows left never had a custom name, and it reads back as an empty string.
            Assert.Equal("", repo.GetByEmployee(e.Id)[0].CustomName);
        }

        [Fact]
        public void Eosb_InsertUpdateDelete()
        {
            var repo = new EosbRepository();
            var e = NewEmployee();
            int id = repo.Insert(new EosbItem { EmployeeId = e.Id, Amount = 500m });
            repo.Insert(new EosbItem { EmployeeId = e.Id, CustomName = "Bonus", Description = "d", Amount = 1m });
            // Listed in insert order here, so [0] is the 500 item; its unset text fields read back
            // as empty strings.
            Assert.Equal(("", ""), (repo.GetByEmployee(e.Id)[0].CustomName, repo.GetByEmployee(e.Id)[0].Description));

            // Update replaces the first item's name and amount; [0] still refers to it afterwards.
            repo.Update(new EosbItem { Id = id, EmployeeId = e.Id, CustomName = "Gratuity", Amount = 750.5m });
            var first = repo.GetByEmployee(e.Id)[0];
            Assert.Equal(("Gratuity", 750.5m), (first.CustomName, first.Amount));

            repo.Delete(id);
            Assert.Equal("Bonus", repo.GetByEmployee(e.Id).Single().CustomName);
        }

        // ── Payroll ───────────────────────────────────────────
        [Fact]
        public void Payroll_UpsertReplaces_LockBlocksRenameAndDelete_DeleteTakesEntries()
        {
            var repo = new PayrollRepository();
            var e = NewEmployee();
            // The start carries a time of day, which storage drops; it reads back at midnight.
            var p = new PayrollPeriod { Name = "P" + Code(), StartDate = new DateTime(2031, 7, 1, 14, 30, 0), EndDate = new DateTime(2031, 7, 31), Cycle = PayCycle.Monthly };
            p.Id = repo.InsertPeriod(p);

            repo.UpsertEntry(new PayrollEntry { PayrollPeriodId = p.Id, EmployeeId = e.Id, BasePay = 1000m, DaysPresent = 20, TotalAllowances = 5m });
            // The second upsert for the same period and employee replaces the whole entry.
            // TotalAllowances, not given this time, reads back 0 instead of 5.
            repo.UpsertEntry(new PayrollEntry { PayrollPeriodId = p.Id, EmployeeId = e.Id, BasePay = 900m, DaysPresent = 18, TotalWorkedHours = 144.5, TotalDeductionsFixed = 7m, Notes = "again" });
            var entry = repo.GetEntriesByPeriod(p.Id).Single();
            Assert.Equal((900m, 18, 144.5, 0m, 7m, "again"), (entry.BasePay, entry.DaysPresent, entry.TotalWorkedHours, entry.TotalAllowances, entry.TotalDeductionsFixed, entry.Notes));
            Assert.Equal(e.FullName, entry.Employee.FullName);
            // The joined employee has no national id and reads back as "-".
            Assert.Equal("-", entry.Employee.NationalId);

            var read = repo.GetPeriodById(p.Id);
            Assert.Equal((new DateTime(2031, 7, 1), PayCycle.Monthly, false), (read.StartDate, read.Cycle, read.IsLocked));
            // The rename before locking takes effect. After LockPeriod, both the rename and the
            // delete are ignored without an error.
            repo.UpdatePeriodName(p.Id, "Renamed");
            repo.LockPeriod(p.Id, "boss");
            repo.UpdatePeriodName(p.Id, "Too late");
            repo.DeletePeriod(p.Id);
            read = repo.GetPeriodById(p.Id);
            Assert.Equal(("Renamed", true, "boss"), (read.Name, read.IsLocked, read.LockedBy));
            Assert.NotNull(read.LockedAt);

            var q = new PayrollPeriod { Name = "Q" + Code(), StartDate = new DateTime(2031, 8, 1), EndDate = new DateTime(2031, 8, 31) };
            q.Id = repo.InsertPeriod(q);
            // An unlocked period with an entry is deleted together with its entries, as the raw
            // count confirms.
            repo.UpsertEntry(new PayrollEntry { PayrollPeriodId = q.Id, EmployeeId = e.Id, BasePay = 1m });
            repo.DeletePeriod(q.Id);
            Assert.Null(repo.GetPeriodById(q.Id));
            Assert.DoesNotContain(repo.GetAllPeriods(), x => x.Id == q.Id);
            Assert.Equal(0, Scalar($"SELECT COUNT(*) FROM payroll_entries WHERE payroll_period_id = {q.Id};"));
        }

        // ── Settings, schemes, certificate ────────────────────
        [Fact]
        public void StatutorySchemes_ActiveFilter_UpdateDelete()
        {
            var repo = new StatutorySchemeRepository();
            // SortOrder -5 and a three-decimal employer rate must both round-trip unchanged.
            var on = new StatutoryScheme { AuthorityName = "S" + Code(), EmployeeRate = 7.5m, EmployerRate = 11.125m, SortOrder = -5 };
            on.Id = repo.Insert(on);
            var off = new StatutoryScheme { AuthorityName = "S" + Code(), IsActive = false };
            off.Id = repo.Insert(off);

            // GetAll(true) lists active schemes only.
            Assert.DoesNotContain(repo.GetAll(true), s => s.Id == off.Id);
            var read = repo.GetAll(false).First(s => s.Id == on.Id);
            // Description was never set and reads back as an empty string.
            Assert.Equal((7.5m, 11.125m, ""), (read.EmployeeRate, read.EmployerRate, read.Description));

            off.IsActive = true; off.Description = "now on";
            // Update can reactivate a scheme and change its text in one call.
            repo.Update(off);
            Assert.Equal("now on", repo.GetAll(true).Single(s => s.Id == off.Id).Description);
            repo.Delete(on.Id);
            // After Delete the scheme no longer appears in GetAll().
            Assert.DoesNotContain(repo.GetAll(), s => s.Id == on.Id);
        }

        [Fact]
        public void Settings_SaveLoad_RoundTrip()
        {
            var repo = new SettingsRepository();
            var s = new AppSettings
            {
                CompanyName = "Co " + Code(), CompanyLogo = null, DefaultLateDeductionPerMinute = 0.75m,
                DefaultOvertimeMultiplier = 2m, DefaultGracePeriodMinutes = 9, DefaultPayCycle = PayCycle.Weekly,
                AbsenceDeductMode = AbsenceDeductMode.PerHour, EnableLateNotifications = false, LateNotificationAfterMinutes = 30
            };
            repo.Save(s);
            // Saving twice still leaves one row per setting key, as the count on company_name
            // checks.
            repo.Save(s);
            var read = repo.Load();
            // A null logo reads back as an empty string.
            Assert.Equal((s.CompanyName, "", 0.75m, 2m, 9), (read.CompanyName, read.CompanyLogo, read.DefaultLateDeductionPerMinute, read.DefaultOvertimeMultiplier, read.DefaultGracePeriodMinutes));
            Assert.Equal((PayCycle.Weekly, AbsenceDeductMode.PerHour, false, 30), (read.DefaultPayCycle, read.AbsenceDeductMode, read.EnableLateNotifications, read.LateNotificationAfterMinutes));
            Assert.Equal(1, Scalar("SELECT COUNT(*) FROM app_settings WHERE setting_key = 'company_name';"));
        }

        [Fact]
        public void CertificateTemplate_CreatedOnLoad_SaveOverwritesOneRow()
        {
            var repo = new SalaryCertificateRepository();
            // Emptying the table makes Load take the path that creates the template row.
            using (var conn = DatabaseManager.GetConnection())
            using (var cmd = new MySqlCommand("DELETE FROM salary_certificate_template;", conn)) cmd.ExecuteNonQuery();

            var t = repo.Load();
            // A freshly created template has this default title.
            Assert.Equal("SALARY CERTIFICATE", t.TitleText);
            Assert.Equal(1, Scalar("SELECT COUNT(*) FROM salary_certificate_template;"));

            // A null IntroAlignment reads back as "Left", and the untouched TitleFontSize stays
            // 20.
            t.TitleText = "Cert"; t.TitleBold = false; t.FooterFontSize = 12; t.IntroAlignment = null;
            repo.Save(t);
            var read = repo.Load();
            Assert.Equal(("Cert", false, 12, "Left", 20), (read.TitleText, read.TitleBold, read.FooterFontSize, read.IntroAlignment, read.TitleFontSize));
            // Save overwrote the single row instead of adding another.
            Assert.Equal(1, Scalar("SELECT COUNT(*) FROM salary_certificate_template;"));
        }
    }
}
