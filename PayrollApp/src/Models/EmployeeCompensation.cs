/*
 * One fixed allowance or deduction line for an employee, with labels for display.
 */
namespace PayrollApp.Models
{
    public class EmployeeCompensation
    {
        public int    Id         { get; set; }
        public int    EmployeeId { get; set; }
        public CompensationType     Type   { get; set; }
        public CompensationCategory Category { get; set; }
        public string CustomName { get; set; } // For "Other" category
        public decimal Amount    { get; set; }

        /// <summary>
        /// Any Type other than Allowance is labelled as a deduction.
        /// </summary>
        public string TypeLabel => Type == CompensationType.Allowance ? "Allowance" : "Deduction";

        /// <summary>
        /// Maps each category to a readable name; Other shows CustomName unless it is blank, and an
        /// unlisted category falls back to its enum name.
        /// </summary>
        public string CategoryLabel => Category switch
        {
            CompensationCategory.Housing => "Housing",
            CompensationCategory.Transportation => "Transportation",
            CompensationCategory.ShiftAllowance => "Shift Allowance",
            CompensationCategory.WorkRelated => "Work-Related",
            CompensationCategory.HealthInsurance => "Health Insurance",
            CompensationCategory.SocialInsurance => "Social Insurance",
            CompensationCategory.IncomeTax => "Income Tax",
            CompensationCategory.EmployeeRelated => "Employee Related",
            CompensationCategory.SavingPlan => "Saving Plan",
            CompensationCategory.Other => string.IsNullOrWhiteSpace(CustomName) ? "Other" : CustomName,
            _ => Category.ToString()
        };
    }
}
