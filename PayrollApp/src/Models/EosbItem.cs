/*
 * A named amount with a description, tied to one employee by EmployeeId.
 */
namespace PayrollApp.Models
{
    public class EosbItem
    {
        public int    Id          { get; set; }
        public int    EmployeeId  { get; set; }
        public string CustomName  { get; set; }
        public string Description { get; set; }
        public decimal Amount     { get; set; }
    }
}
