/*
 * Bundles a report's data table with its summary text.
 */
using PayrollApp.Data;
using PayrollApp.Helpers;
using System.Data;
using System.Windows;

namespace PayrollApp.ViewModels
{
    public class ReportResult
    {
        public DataTable Table { get; set; }
        public string Summary { get; set; }
    }
}
