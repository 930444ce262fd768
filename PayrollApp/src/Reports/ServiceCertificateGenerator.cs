/*
 * Builds an A4 service certificate PDF for one employee and writes it to the given file path. A
 * single static method sets the QuestPDF Community license, then lays out the page: a centered
 * company header, a certifying paragraph, a two-column table of employment details with
 * alternating row shading, a signature block and a footer. Apart from the color constants and the
 * process-wide license setting, nothing is shared between calls, so each call builds its document
 * only from the employee and company name passed in.
 */
using System;
using PayrollApp.Models;
using QuestPDF.Fluent;
using QuestPDF.Helpers;
using QuestPDF.Infrastructure;

namespace PayrollApp.Reports
{
    public static class ServiceCertificateGenerator
    {
        /// <summary>
        /// Hex colors shared across the header, table shading and footer, so changing one recolors
        /// every element that uses it.
        /// </summary>
        private const string PrimaryHex = "#1E3A5F";
        private const string BorderHex = "#D1D9E6";
        private const string TextSecHex = "#64748B";
        private const string BgLightHex = "#F0F5FF";

        public static void Generate(string filePath, Employee employee, string companyName)
        {
            // The license is a global QuestPDF setting and must be in place before GeneratePdf
            // runs; setting it on each call keeps Generate usable without separate startup code.
            QuestPDF.Settings.License = LicenseType.Community;

            Document.Create(container =>
            {
                container.Page(page =>
                {
                    page.Size(PageSizes.A4);
                    page.Margin(50);
                    page.DefaultTextStyle(x => x.FontFamily("Arial").FontSize(10));

                    // Content is one vertical column; the bare Height(n) items are empty spacers
                    // that set the vertical gaps in points.
                    page.Content().Column(col =>
                    {
                        col.Item().AlignCenter().Text(companyName)
                            .FontSize(20).Bold().FontColor(PrimaryHex);

                        col.Item().Height(4);

                        col.Item().LineHorizontal(2).LineColor(PrimaryHex);

                        col.Item().Height(20);

                        col.Item().AlignCenter().Text("SERVICE CERTIFICATE")
                            .FontSize(16).Bold().FontColor(PrimaryHex);

                        col.Item().Height(6);

                        // Formatted as a two-digit day, full month name and four-digit year; the
                        // month name follows the current culture.
                        col.Item().AlignRight().Text($"Date: {DateTime.Today:dd MMMM yyyy}")
                            .FontSize(9).FontColor(TextSecHex).Italic();

                        col.Item().Height(24);

                        col.Item().Text("To Whom It May Concern,")
                            .FontSize(10.5f);

                        col.Item().Height(12);

                        // Separate spans let the employee and company names be bold inside one
                        // flowing paragraph; a null FullName prints a dash instead.
                        col.Item().Text(txt =>
                        {
                            txt.Span("This is to certify that ")
                                .FontSize(10.5f);
                            txt.Span(employee.FullName ?? "—")
                                .Bold().FontSize(10.5f);
                            txt.Span(" was employed with ")
                                .FontSize(10.5f);
                            txt.Span(companyName)
                                .Bold().FontSize(10.5f);
                            txt.Span(", and their employment details are as follows:")
                                .FontSize(10.5f);
                        });

                        col.Item().Height(18);

                        col.Item().Table(table =>
                        {
                            table.ColumnsDefinition(cols =>
                            {
                                // Relative widths 2 and 3 split the table 2:3, so labels get 40%
                                // of the width and values 60%.
                                cols.RelativeColumn(2);
                                cols.RelativeColumn(3);
                            });

                            // Adds exactly two cells, which fill one row of the two-column table,
                            // so each call is one row. Being static, it cannot capture locals and
                            // takes the table as a parameter; even selects the light background,
                            // and callers alternate it to stripe the rows.
                            static void Row(string label, string? value, bool even,
                                TableDescriptor t)
                            {
                                var bg = even ? BgLightHex : "#FFFFFF";

                                t.Cell().Background(bg)
                                    .Padding(8).PaddingLeft(12)
                                    .Text(label).Bold().FontSize(9.5f);

                                t.Cell().Background(bg)
                                    .Padding(8)
                                    .Text(value ?? "—").FontSize(9.5f);
                            }

                            Row("Full Name", employee.FullName, false, table);
                            Row("National ID", employee.NationalId, true, table);
                            Row("Nationality", employee.Nationality, false, table);
                            Row("Employee ID", employee.EmployeeCode, true, table);
                            Row("Job Title", employee.Position, false, table);
                            Row("Department", employee.Department, true, table);
                            Row("Date of Joining",
                                employee.HireDate.ToString("dd MMMM yyyy"),
                                false, table);
                            // A missing termination date shows a dash rather than failing on
                            // .Value.
                            Row("Last Working Day",
                                employee.TerminationDate.HasValue
                                    ? employee.TerminationDate.Value.ToString("dd MMMM yyyy")
                                    : "—",
                                true, table);
                            // N2 gives group separators and two decimals, so 12500 becomes
                            // "12,500.00" under an English culture.
                            Row("Last Basic Salary",
                                $"{employee.MonthlySalary:N2}",
                                false, table);
                        });

                        col.Item().Height(24);

                        col.Item().Text(
                            "This certificate is issued upon the request of the above-mentioned employee for whatever legal purposes it may serve.")
                            .FontSize(10.5f);

                        col.Item().Height(40);

                        // The signature block takes 2 of 5 width units (40%); the empty
                        // RelativeItem(3) holds the rest, keeping the block on the left.
                        col.Item().Row(row =>
                        {
                            row.RelativeItem(2).Column(sig =>
                            {
                                // An empty 45-point box with a bottom border draws the line to
                                // sign on.
                                sig.Item().Height(45)
                                    .BorderBottom(1).BorderColor("#94A3B8");

                                sig.Item().Height(4);

                                sig.Item().Text("HR Manager")
                                    .Bold().FontSize(10);

                                sig.Item().Text("Human Resources Department")
                                    .FontSize(9).FontColor(TextSecHex);
                            });

                            row.RelativeItem(3);
                        });
                    });

                    // The footer uses an abbreviated month, unlike the full month in the body
                    // date.
                    page.Footer().Column(col =>
                    {
                        col.Item().LineHorizontal(0.5f).LineColor(BorderHex);
                        col.Item().Height(5);
                        col.Item().AlignCenter().Text(
                            $"{companyName}  ·  Generated {DateTime.Now:dd MMM yyyy}")
                            .FontSize(7.5f).FontColor(TextSecHex).Italic();
                    });
                });
            })
            .GeneratePdf(filePath);
        }
    }
}
