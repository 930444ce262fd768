/*
 * A contribution scheme with employee and employer rates, a sort order and an active flag.
 */
namespace PayrollApp.Models
{
    public class StatutoryScheme
    {
        public int    Id            { get; set; }
        public string AuthorityName { get; set; }
        public string Description   { get; set; }
        public decimal EmployeeRate { get; set; }
        public decimal EmployerRate { get; set; }
        public int    SortOrder     { get; set; }
        public bool   IsActive      { get; set; } = true;

        /// <summary>
        /// Sum of the two rates: 8 and 12 give 20.
        /// </summary>
        public decimal TotalRate => EmployeeRate + EmployerRate;

        /// <summary>
        /// Falls back to an empty string when AuthorityName is null.
        /// </summary>
        public override string ToString() => AuthorityName ?? "";
    }
}
