/*
 * Checks attendance and pay arithmetic against hand-worked figures. Rec builds a record from clock
 * strings, and Calc runs AttendanceCalculator on it in place against the default schedule. The
 * computed records then feed SalaryCalculator, padded out by Month. The last test uses the test
 * database, so ScheduleResolver loads a stored schedule through a real ScheduleRepository.
 */
using System;
using System.Collections.Generic;
using PayrollApp.Data;
using PayrollApp.Logic;
using PayrollApp.Models;
using Xunit;

namespace PayrollApp.Tests
{
    public class LogicTests
    {
        // 2021-02-01 is a Monday; the default schedule is Monday to Friday, 09:00–17:00, 480 minutes.
        private static readonly DateTime Mon = new(2021, 2, 1);
        /// <summary>
        /// A default-constructed schedule shared by every test; Month also uses it to pick the days
        /// that need an Absent record.
        /// </summary>
        private static readonly WorkSchedule Std = new();

        /// <summary>
        /// A null clock string leaves that punch null, which is how a missing clock-in or clock-out
        /// is modelled. Otherwise the time is added to the date, so 09:12 becomes that day at 9 h
        /// 12 min.
        /// </summary>
        private static AttendanceRecord Rec(DateTime day, string clockIn, string clockOut, int breakMin = 0) => new()
        {
            WorkDate     = day,
            ClockIn      = clockIn  == null ? null : day + TimeSpan.Parse(clockIn),
            ClockOut     = clockOut == null ? null : day + TimeSpan.Parse(clockOut),
            BreakMinutes = breakMin,
        };

        /// <summary>
        /// Calculate fills the record's computed fields in place, and returning the same object
        /// lets a record be built and calculated in one expression. Grace defaults to 5 minutes.
        /// </summary>
        private static AttendanceRecord Calc(AttendanceRecord r, int grace = 5)
        {
            AttendanceCalculator.Calculate(r, Std, grace);
            return r;
        }

        // ── AttendanceCalculator ──────────────────────────────────────────

        [Fact]
        public void Lateness_NoneWithinGrace_GraceLeftOutBeyondIt()
        {
            // Arriving exactly at the grace limit counts as on time. At 09:12 the 12 late minutes
            // lose the 5 grace minutes, which leaves 7.
            Assert.Equal(0, Calc(Rec(Mon, "09:05", "17:00")).LateMinutes);
            Assert.Equal(7, Calc(Rec(Mon, "09:12", "17:00")).LateMinutes);
        }

        [Fact]
        public void WorkDay_WorkedLessBreak_EarlyLeave_AndOvertimeBeyondExpectedDay()
        {
            // 09:00 to 16:30 is 450 minutes less the 30-minute break, so 420 are worked. Early
            // leave is measured from the 17:00 end of shift, giving 30 rather than the 60-minute
            // shortfall against 480.
            var early = Calc(Rec(Mon, "09:00", "16:30", 30));
            Assert.Equal(420, early.WorkedMinutes);
            Assert.Equal(30,  early.EarlyLeaveMinutes);
            Assert.Equal(0,   early.OvertimeMinutes);

            var ot = Calc(Rec(Mon, "08:30", "19:00", 60));      // 630 - 60 = 570 worked, 480 expected
            Assert.Equal(570, ot.WorkedMinutes);
            Assert.Equal(90,  ot.OvertimeMinutes);
            Assert.Equal(0,   ot.EarlyLeaveMinutes);
            // Clocking in before 09:00 is not lateness and counts as worked time, which is why the
            // early start lifts overtime to 90.
            Assert.Equal(0,   ot.LateMinutes);
            Assert.False(ot.IsWeekendOT);
        }

        [Fact]
        public void DayOff_AllTimeWorkedIsWeekendOvertime()
        {
            // On a day the schedule doesn't work there is no expected day, so all 240 minutes are
            // overtime and none is late or early.
            var r = Calc(Rec(Mon.AddDays(5), "11:00", "15:00"));  // Saturday
            Assert.Equal(240, r.OvertimeMinutes);
            Assert.Equal(0,   r.LateMinutes);
            Assert.Equal(0,   r.EarlyLeaveMinutes);
            Assert.True(r.IsWeekendOT);
        }

        [Fact]
        public void Recalculation_KeepsApprovalForSameOvertime_ResetsItWhenAmountChanges()
        {
            // 09:00 to 18:00 is 540 minutes, 60 over the 480-minute day.
            var r = Calc(Rec(Mon, "09:00", "18:00"));
            r.OvertimeStatus = OvertimeStatus.Approved;

            Calc(r);
            Assert.Equal(OvertimeStatus.Approved, r.OvertimeStatus);

            // Clocking out 30 minutes later gives 90 overtime minutes, a changed amount, so the
            // approval no longer holds.
            r.ClockOut = Mon + TimeSpan.Parse("18:30");
            Calc(r);
            Assert.Equal(90, r.OvertimeMinutes);
            Assert.Equal(OvertimeStatus.Pending, r.OvertimeStatus);
        }

        [Fact]
        public void ClockInAlone_SetsLatenessOnly_NoPunchesGiveZero_StatusKept()
        {
            var r = Rec(Mon, "09:20", null);
            r.Status = AttendanceStatus.HalfDay;
            // Grace 0 makes the full 20 minutes late. Without a clock-out no time is worked, and
            // the status set before calculating is left as it was.
            Calc(r, grace: 0);
            Assert.Equal(20, r.LateMinutes);
            Assert.Equal(0,  r.WorkedMinutes + r.EarlyLeaveMinutes + r.OvertimeMinutes);
            Assert.Equal(AttendanceStatus.HalfDay, r.Status);

            var none = Rec(Mon, null, null);
            none.OvertimeMinutes = 30;                            // stale figure from an earlier punch
            // With neither punch, every computed field is reset to zero, including the leftover
            // overtime.
            Calc(none);
            Assert.Equal(0, none.WorkedMinutes + none.LateMinutes + none.EarlyLeaveMinutes + none.OvertimeMinutes);
        }

        // ── SalaryCalculator ──────────────────────────────────────────────

        /// <summary>Records as GeneratePayroll builds them: the stored ones plus an Absent record per scheduled day without one.</summary>
        private static List<AttendanceRecord> Month(Employee emp, PayrollPeriod p, params AttendanceRecord[] stored)
        {
            // Stored records are kept as given; an Absent record is added only for a scheduled day
            // with no record, matched by date alone.
            var records = new List<AttendanceRecord>(stored);
            for (var d = p.StartDate; d <= p.EndDate; d = d.AddDays(1))
                if (Std.IsWorkDay(d.DayOfWeek) && !records.Exists(r => r.WorkDate.Date == d.Date))
                    records.Add(new AttendanceRecord { EmployeeId = emp.Id, WorkDate = d, Status = AttendanceStatus.Absent });
            return records;
        }

        /// <summary>
        /// The period spans four full Monday-to-Sunday weeks, so the default schedule has 20 work
        /// days and 4 Saturdays in it.
        /// </summary>
        private static readonly PayrollPeriod Feb = new() { Id = 7, StartDate = Mon, EndDate = new DateTime(2021, 2, 28), Cycle = PayCycle.Monthly };

        [Fact]
        public void PayrollEntry_MonthlyEmployee_FiguresByHand()
        {
            var emp = new Employee { Id = 3, MonthlySalary = 3520m, EarlyLeaveDeductionPerMinute = 0.25m }; // 20/h
            // 09:12 to 19:00 is 588 minutes less the 60-minute break, so 528 are worked, 48 over
            // the expected 480.
            var ot  = Calc(Rec(Mon, "09:12", "19:00", 60));     // 528 worked, 7 late, 48 OT
            ot.OvertimeStatus = OvertimeStatus.Approved;
            var records = Month(emp, Feb,
                ot,
                Calc(Rec(Mon.AddDays(1), "09:00", "16:30")),    // 450 worked, 30 early
                Calc(Rec(Mon.AddDays(5), "10:00", "12:00")),    // Saturday: 120 OT, pending: unpaid
                new AttendanceRecord { WorkDate = Mon.AddDays(2), Status = AttendanceStatus.Leave });
            // Calculate keeps whatever status a record has, so records with a clock-in are marked
            // Present here. That makes the Saturday a present day too, for three in all.
            foreach (var r in records) if (r.ClockIn != null) r.Status = AttendanceStatus.Present;

            // February 2021 has 20 work days: 3 with records, 17 absent, 2 of them covered by paid leave.
            var e = SalaryCalculator.CalculatePayrollEntry(emp, Std, records, new AppSettings(), Feb, 2);

            Assert.Equal((3, 7), (e.EmployeeId, e.PayrollPeriodId));
            Assert.Same(emp, e.Employee);
            Assert.Equal(18.3, e.TotalWorkedHours, 6);           // (528 + 450 + 120) / 60
            Assert.Equal(0.8,  e.TotalOvertimeHours, 6);         // approved 48 min only
            Assert.Equal((7d, 30d), (e.TotalLateMinutes, e.TotalEarlyLeave));
            // Of the 17 generated Absent days, the paid-leave argument moves 2 to leave. That
            // leaves 15 absent, and gives 1 stored + 2 = 3 leave.
            Assert.Equal((3, 15, 3, 0), (e.DaysPresent, e.DaysAbsent, e.DaysLeave, e.DaysHoliday));
            Assert.Equal(3520m,  e.BasePay);
            Assert.Equal(24m,    e.OvertimePay);                 // 0.8 h × 20 × 1.5
            Assert.Equal(3.50m,  e.LateDeduction);               // 7 × default 0.5
            Assert.Equal(7.50m,  e.EarlyLeaveDeduct);            // 30 × employee's 0.25
            Assert.Equal(2640m,  e.AbsenceDeduction);            // 15 days × 3520 / 20
            Assert.Equal(893m,   e.NetPay);                      // 3520 + 24 - 3.5 - 7.5 - 2640

            // Only the absence mode differs from the first calculation; per hour it charges the
            // schedule's 8 hours for each absent day at the hourly rate the overtime pay uses.
            var perHour = SalaryCalculator.CalculatePayrollEntry(emp, Std, records,
                new AppSettings { AbsenceDeductMode = AbsenceDeductMode.PerHour }, Feb, 2);
            Assert.Equal(2400m, perHour.AbsenceDeduction);       // 15 days × 8 h × 20
        }

        [Fact]
        public void BasePay_HourlyPaysHoursLessOvertimeWithoutAbsenceDeduction_ShortCyclesProrateSalary()
        {
            // An hourly employee is paid for worked hours with the overtime hours taken out of
            // base pay, so those hours are paid once, at the overtime rate.
            var hourly = new Employee { PayType = PayType.Hourly, HourlyRate = 10m };
            var day    = Calc(Rec(Mon, "09:00", "18:00"));       // 540 worked, 60 OT
            day.OvertimeStatus = OvertimeStatus.Approved;
            var e = SalaryCalculator.CalculatePayrollEntry(hourly, Std, Month(hourly, Feb, day), new AppSettings(), Feb, 0);
            Assert.Equal(80m, e.BasePay);                        // (9 worked h − 1 OT h) × 10
            Assert.Equal(15m, e.OvertimePay);                    // 1 h × 10 × 1.5
            // The 19 generated Absent days (20 less the worked Monday) bring no deduction for
            // hourly pay.
            Assert.Equal(19,  e.DaysAbsent);
            Assert.Equal(0m,  e.AbsenceDeduction);

            var monthly = new Employee { MonthlySalary = 5200m };
            // The period is one Monday with no records, yet base pay follows the cycle: salary ×
            // 12 divided by 52 weekly or 26 bi-weekly periods, so 5200 × 12 / 26 = 2400.
            decimal Base(PayCycle c) => SalaryCalculator.CalculatePayrollEntry(monthly, Std, new List<AttendanceRecord>(),
                new AppSettings(), new PayrollPeriod { StartDate = Mon, EndDate = Mon, Cycle = c }, 0).BasePay;
            Assert.Equal(1200m, Base(PayCycle.Weekly));          // 5200 × 12 / 52
            Assert.Equal(2400m, Base(PayCycle.BiWeekly));
        }

        [Fact]
        public void CountScheduledWorkdays_NullMeansMondayToFriday()
        {
            // The period holds 20 weekdays; with WorksSaturday its 4 Saturdays are added, for 24.
            Assert.Equal(20, SalaryCalculator.CountScheduledWorkdays(null, Feb.StartDate, Feb.EndDate));
            Assert.Equal(24, SalaryCalculator.CountScheduledWorkdays(new WorkSchedule { WorksSaturday = true }, Feb.StartDate, Feb.EndDate));
        }

        // ── ScheduleResolver ──────────────────────────────────────────────

        [Fact]
        public void Resolve_LoadsTheAssignedScheduleInFull_ElseTheDefault()
        {
            // Read only for its side effect, so the test database is in place before the
            // repository is used.
            _ = TestDatabase.ConnectionString;
            var repo = new ScheduleRepository();
            // A fresh GUID keeps the name distinct on each run. The Saturday work and the 07:00
            // start differ from a default schedule, so they can show where the schedule came from.
            int id   = repo.Insert(new WorkSchedule { Name = $"T-{Guid.NewGuid():N}", WorksSaturday = true, Shift1Start = new TimeSpan(7, 0, 0) });
            var res  = new ScheduleResolver(repo);

            // A loaded employee's WorkSchedule holds only Id and Name.
            var s = res.Resolve(new Employee { WorkScheduleId = id, WorkSchedule = new WorkSchedule { Id = id, Name = "x" } });
            // WorksSaturday and the 7 o'clock start are not on the Id-and-Name stub the employee
            // carries, so they can only come from the repository.
            Assert.Equal((id, true, 7), (s.Id, s.WorksSaturday, s.Shift1Start.Hours));
            // An employee with no schedule gets the repository's default, compared by Id, or Id 0
            // when there is no default.
            Assert.Equal(repo.GetDefault()?.Id ?? 0, res.Resolve(new Employee()).Id);
        }
    }
}
