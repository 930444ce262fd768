/*
 * Writes each saveable document from fixed sample data, then reopens the file to check what it
 * holds. Excel reports are read through ClosedXML cells, and PDFs through the words PdfPig
 * extracts. Each test takes its own path from TempFile, builds its models inline or from Emp and
 * SampleTable, calls one generator, and compares the result with figures formatted by N. PDF
 * checks rely on PdfText flattening every page into one space-separated string, so a phrase that
 * spans cells or wrapped lines still matches as one run of words.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using ClosedXML.Excel;
using PayrollApp.Models;
using PayrollApp.Reports;
using UglyToad.PdfPig;
using Xunit;

namespace PayrollApp.Tests
{
    /// <summary>
    /// Every document a user can save, written through its generator as the view models and
    /// dialogs call it, then read back from the file.
    /// </summary>
    public class DocumentTests
    {
        private const string Company = "Acme Trading";
        /// <summary>
        /// The period bounds appear in the Excel subtitle in dd MMM yyyy form, and they are the
        /// start and end of the PayrollPeriod models.
        /// </summary>
        private static readonly DateTime From = new(2024, 5, 1);
        private static readonly DateTime To   = new(2024, 5, 31);

        // ── Helpers ───────────────────────────────────────────────────────

        private static string TempFile(string ext) =>
            Path.Combine(Path.GetTempPath(), $"doc_{Guid.NewGuid():N}.{ext}");

        /// <summary>All words of all pages, joined by single spaces.</summary>
        private static string PdfText(string path)
        {
            // PdfPig gives words in page order, and joining them with single spaces drops the
            // layout. A table row reads as TOTAL followed by its figures, and a label wrapped onto
            // a second line still sits next to its figure.
            using var pdf = PdfDocument.Open(path);
            return string.Join(" ", pdf.GetPages().SelectMany(p => p.GetWords()).Select(w => w.Text));
        }

        /// <summary>
        /// N2 groups thousands and keeps two decimals in the current culture, so expected text is
        /// built the same way as printed text; 1334.50m becomes 1,334.50 where the group separator
        /// is a comma.
        /// </summary>
        private static string N(decimal d) => d.ToString("N2");

        /// <summary>A report table as ReportsViewModel builds them: text, int, double and decimal columns.</summary>
        private static DataTable SampleTable()
        {
            // The DBNull cells check that a missing value is left out of a column total instead of
            // breaking it: Hours sums to 7.5 + 2.25 = 9.75 and Pay to 1234.50 + 100 = 1334.50.
            var t = new DataTable();
            t.Columns.Add("Employee", typeof(string));
            t.Columns.Add("Days",     typeof(int));
            t.Columns.Add("Hours",    typeof(double));
            t.Columns.Add("Pay",      typeof(decimal));
            t.Rows.Add("Alice", 3, 7.5,          1234.50m);
            t.Rows.Add("Bob",   2, DBNull.Value, 100m);
            t.Rows.Add("Carol", 0, 2.25,         DBNull.Value);
            return t;
        }

        /// <summary>
        /// The hire date and the 2000 salary drive the service length, package and last-salary
        /// figures asserted in the termination tests.
        /// </summary>
        private static Employee Emp() => new()
        {
            Id = 1, EmployeeCode = "E-100", FullName = "Jane Doe", NationalId = "285010112345",
            Nationality = "Kuwaiti", Department = "Finance", Position = "Accountant",
            MonthlySalary = 2000m, HireDate = new DateTime(2020, 3, 15)
        };

        // ── Reports (ReportsViewModel) ───────────────────────────────────

        [Fact]
        public void ReportExcel_WritesHeadingRowsAndNumericTotals()
        {
            string path = TempFile("xlsx");
            ExcelReportGenerator.ExportDataTable(SampleTable(), "Salary", path, From, To, Company);

            using var wb = new XLWorkbook(path);
            var ws = wb.Worksheet(1);
            Assert.Equal(Company, ws.Cell(1, 1).GetString());
            Assert.Equal("Salary", ws.Cell(2, 1).GetString());
            Assert.Contains($"{From:dd MMM yyyy}", ws.Cell(3, 1).GetString());
            Assert.Contains($"{To:dd MMM yyyy}",   ws.Cell(3, 1).GetString());

            // The header row is found by its first cell, not by a fixed row number, so the later
            // row offsets count from wherever the table starts.
            var header = ws.RowsUsed().First(r => r.Cell(1).GetString() == "Employee");
            Assert.Equal(new[] { "Employee", "Days", "Hours", "Pay" },
                         Enumerable.Range(1, 4).Select(c => header.Cell(c).GetString()));
            var first = ws.Row(header.RowNumber() + 1);
            Assert.Equal("Alice", first.Cell(1).GetString());
            Assert.Equal(1234.5,  first.Cell(4).GetDouble());

            // Three data rows follow the header, so the total sits at header + 4; Days totals 3 +
            // 2 + 0 = 5.
            var total = ws.Row(header.RowNumber() + 4);
            Assert.Equal("TOTAL", total.Cell(1).GetString());
            Assert.Equal(5,       total.Cell(2).GetDouble());
            Assert.Equal(9.75,    total.Cell(3).GetDouble());
            Assert.Equal(1334.5,  total.Cell(4).GetDouble());
        }

        [Fact]
        public void ReportPdf_PrintsRowsAndNumericTotals()
        {
            string path = TempFile("pdf");
            PdfReportGenerator.ExportDataTable(SampleTable(), "Salary", path, From, To, Company);

            string text = PdfText(path);
            Assert.Contains(Company, text);
            Assert.Contains("Alice", text);
            Assert.Contains(N(1234.50m), text);
            // Integer totals print with two decimals like the others.
            Assert.Contains("TOTAL 5.00 9.75 " + N(1334.50m), text);
        }

        [Fact]
        public void PayrollTaxReport_TotalsEachAuthorityFromRoundedRows()
        {
            string path = TempFile("pdf");
            // Gross per row is BasePay plus TotalAllowances: 1000, 2345.67 and 100.10, which total
            // 3445.77, the first figure of each authority's TOTAL row.
            var entries = new List<PayrollEntry>
            {
                new() { EmployeeId = 1, Employee = Emp(), BasePay = 1000m },
                new() { EmployeeId = 2, BasePay = 2000m, TotalAllowances = 345.67m,
                        Employee = new Employee { Id = 2, EmployeeCode = "E-200", FullName = "Omar Ali" } },
                new() { EmployeeId = 3, BasePay = 100.10m,
                        Employee = new Employee { Id = 3, EmployeeCode = "E-300", FullName = "Sara Khan" } },
            };
            // Each scheme is expected to produce its own TOTAL row of gross, employee share,
            // employer share and their sum.
            var schemes = new List<StatutoryScheme>
            {
                new() { Id = 1, AuthorityName = "Social Security", EmployeeRate = 5m, EmployerRate = 7.5m },
                new() { Id = 2, AuthorityName = "Pension Fund",    EmployeeRate = 2m, EmployerRate = 4m },
            };
            var period = new PayrollPeriod { Id = 1, Name = "May 2024", StartDate = From, EndDate = To };

            // As ReportsViewModel.ExportTaxPdf calls it for the Payroll Tax report.
            TaxReportGenerator.Generate(path, entries, schemes, period, Company, null);

            // The first row is whole: 1000 × 5 % = 50 and × 7.5 % = 75. With the rounded rows
            // below, that gives 50 + 117.28 + 5.00 = 172.28 and 75 + 175.93 + 7.51 = 258.44.
            string text = PdfText(path);
            Assert.Contains("Payroll Tax Report", text);
            Assert.Contains("Omar Ali", text);
            // 2,345.67 × 5 % = 117.2835 → 117.28; × 7.5 % = 175.92525 → 175.93;
            // 100.10 × 5 % = 5.005 → 5.00; × 7.5 % = 7.5075 → 7.51.
            Assert.Contains($"TOTAL {N(3445.77m)} 172.28 258.44 430.72", text);
            // 2,345.67 × 2 % = 46.91; × 4 % = 93.83; 100.10 × 2 % = 2.00; × 4 % = 4.00.
            Assert.Contains($"TOTAL {N(3445.77m)} 68.91 137.83 206.74", text);
            // The summary adds the same rounded rows (unrounded it would show 172.29 and 258.43).
            Assert.Contains("Social Security 5.00% 7.50% 172.28 258.44 430.72", text);
            // For Pension Fund, 20 + 46.91 + 2.00 = 68.91 employee and 40 + 93.83 + 4.00 = 137.83
            // employer, 206.74 combined.
            Assert.Contains("Pension Fund 2.00% 4.00% 68.91 137.83 206.74", text);
        }

        // ── Pay slip (PayrollViewModel) ──────────────────────────────────

        [Fact]
        public void PaySlip_PrintsEarningsDeductionsAndNetAfterStatutory()
        {
            string path = TempFile("pdf");
            // Earnings are 3000 + 251 + 500 = 3751 and deductions 20 + 100 = 120, so net before
            // statutory is 3631.
            var entry = new PayrollEntry
            {
                EmployeeId = 1, Employee = Emp(), BasePay = 3000m, OvertimePay = 251m,
                TotalOvertimeHours = 5.5, TotalAllowances = 500m, LateDeduction = 20m,
                TotalLateMinutes = 40, TotalDeductionsFixed = 100m
            };
            // The deduction's CustomName is the name the slip is expected to print for it.
            var comps = new List<EmployeeCompensation>
            {
                new() { EmployeeId = 1, Type = CompensationType.Allowance, Category = CompensationCategory.Housing, Amount = 500m },
                new() { EmployeeId = 1, Type = CompensationType.Deduction, Category = CompensationCategory.Other,
                        CustomName = "Car Loan", Amount = 100m },
            };
            // Statutory shares are taken on the 3751 earnings: 5 % = 187.55 for the employee and
            // 10 % = 375.10 for the employer. Only the employee share comes off net, 3631 − 187.55
            // = 3443.45.
            var schemes = new List<StatutoryScheme>
            {
                new() { AuthorityName = "Social Security", EmployeeRate = 5m, EmployerRate = 10m },
            };
            var period = new PayrollPeriod { Name = "May 2024", StartDate = From, EndDate = To };

            PaySlipGenerator.Generate(path, entry, period, new AppSettings { CompanyName = Company }, comps, schemes);

            string text = PdfText(path);
            Assert.Contains("Jane Doe", text);
            Assert.Contains("Car Loan", text);
            // The totals cells are narrow, so their label and figure may wrap onto two lines.
            Assert.Matches($@"EARNINGS:.*{Regex.Escape(N(3751m))}.*DEDUCTIONS:.*120\.00", text);
            Assert.Contains("TOTAL STATUTORY 187.55 375.10", text);
            Assert.Contains(N(3631m), text);     // net before statutory
            Assert.Contains(N(3443.45m), text);  // net after statutory
        }

        // ── Salary certificate (ProfileViewModel, SalaryCertificateDialog) ─

        [Fact]
        public void SalaryCertificate_ListsAllowancesOnlyInThePackage()
        {
            string path = TempFile("pdf");
            var emp = Emp();
            emp.MonthlySalary = 4000m;
            // The package is salary plus allowances only, 4000 + 1000 + 250.50 = 5250.50; the
            // income-tax deduction must not appear.
            var comps = new List<EmployeeCompensation>
            {
                new() { Type = CompensationType.Allowance, Category = CompensationCategory.Housing,        Amount = 1000m },
                new() { Type = CompensationType.Allowance, Category = CompensationCategory.Transportation, Amount = 250.50m },
                new() { Type = CompensationType.Deduction, Category = CompensationCategory.IncomeTax,      Amount = 300m },
            };

            SalaryCertificateGenerator.Generate(path, emp, new SalaryCertificateTemplate(), comps, Company);

            string text = PdfText(path);
            Assert.Contains("SALARY CERTIFICATE", text);
            Assert.Contains("Jane Doe", text);
            Assert.Contains($"Housing {N(1000m)}", text);
            Assert.Contains($"TOTAL MONTHLY PACKAGE {N(5250.50m)}", text);
            Assert.DoesNotContain("Income Tax", text);
        }

        [Fact]
        public void SalaryCertificate_FollowsTheTemplatesBoldSettings_BlankTextsTakeTheDefaults()
        {
            string path = TempFile("pdf");
            // A cleared form field is saved as an empty or blank string.
            var tmpl = new SalaryCertificateTemplate { TitleBold = false, IntroText = "Certified herewith.", IntroBold = true,
                                                       TitleText = "", SignatoryName = " ", SignatoryTitle = "" };

            // The empty TitleText still yields a title containing CERTIFICATE, now not bold. The
            // blank SignatoryName and empty SignatoryTitle fall back to HR Manager and Human
            // Resources.
            SalaryCertificateGenerator.Generate(path, Emp(), tmpl, new List<EmployeeCompensation>(), Company);

            using var pdf = PdfDocument.Open(path);
            var words = pdf.GetPage(1).GetWords().ToList();
            // Reads the font of the word's first letter and treats any font name containing Bold
            // as bold; First throws if the word is absent, which fails the test.
            bool IsBold(string word) => words.First(w => w.Text == word).Letters[0].FontName.Contains("Bold");
            Assert.False(IsBold("CERTIFICATE"));
            Assert.True(IsBold("herewith."));
            Assert.Contains("HR Manager Human Resources", string.Join(" ", words.Select(w => w.Text)));
        }

        // ── Termination documents (TerminationDialog) ────────────────────

        [Fact]
        public void FinalSettlement_PrintsServiceLengthPackageAndEosbTotal()
        {
            string path = TempFile("pdf");
            // The EOSB total is 1500 + 250.25 = 1750.25, and with nothing else owed the amount due
            // equals it.
            var items = new List<EosbItem>
            {
                new() { CustomName = "Gratuity",         Description = "21 days per year", Amount = 1500m },
                new() { CustomName = "Leave Encashment", Description = "Unused leave",     Amount = 250.25m },
            };

            // The 500 argument joins the 2000 salary to make the 2500 package. The date is
            // measured from the hire date: 4 years, 3 months and 5 days, or 4 × 12 + 3 = 51 whole
            // months.
            FinalSettlementGenerator.Generate(path, Emp(), items, 500m, new DateTime(2024, 6, 20), Company);

            string text = PdfText(path);
            Assert.Contains("4y 3m 5d (51 months)", text);
            Assert.Contains($"TOTAL MONTHLY PACKAGE {N(2500m)}", text);
            Assert.Contains($"TOTAL EOSB {N(1750.25m)}", text);
            Assert.Contains($"TOTAL AMOUNT DUE {N(1750.25m)}", text);
        }

        [Fact]
        public void ServiceCertificate_PrintsEmploymentDates()
        {
            string path = TempFile("pdf");
            var emp = Emp();
            // The last working day printed comes from TerminationDate, in the same dd MMMM yyyy
            // form as the joining date.
            emp.TerminationDate = new DateTime(2024, 6, 20);

            ServiceCertificateGenerator.Generate(path, emp, Company);

            string text = PdfText(path);
            Assert.Contains("SERVICE CERTIFICATE", text);
            Assert.Contains("This is to certify that Jane Doe was employed with " + Company, text);
            Assert.Contains($"Date of Joining {emp.HireDate:dd MMMM yyyy}", text);
            Assert.Contains($"Last Working Day {emp.TerminationDate:dd MMMM yyyy}", text);
            Assert.Contains($"Last Basic Salary {N(2000m)}", text);
        }
    }
}
