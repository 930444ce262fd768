using PayrollApp.Data;
using PayrollApp.Models;

namespace PayrollApp.Logic
{
    /// <summary>
    /// Finds the work schedule that applies to an employee: the one assigned to them, else the
    /// default schedule, else the built-in Monday-to-Friday 09:00–17:00 week. Never null.
    /// </summary>
    public class ScheduleResolver
    {
        private readonly ScheduleRepository _repo;

        public ScheduleResolver(ScheduleRepository repo) => _repo = repo;

        public WorkSchedule Resolve(Employee emp)
        {
            // A loaded employee's WorkSchedule holds only Id and Name, so the full row is read here.
            var sched = emp?.WorkScheduleId is int id ? _repo.GetById(id) : null;
            return sched ?? _repo.GetDefault() ?? new WorkSchedule();
        }
    }
}
