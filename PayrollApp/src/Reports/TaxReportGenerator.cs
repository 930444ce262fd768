/*
 * Renders a landscape A4 PDF of statutory deductions for one payroll period and writes it to the
 * given path. Generate first picks the schemes to report: the single scheme passed in, or every
 * active scheme in the list. It then lays out a header, an optional cross-scheme summary, one
 * employee-level detail table per scheme and a signature block in a single QuestPDF page, which
 * QuestPDF spreads over as many pages as needed. Every deduction and contribution is gross pay
 * times a percentage rate, rounded to two decimals, and all totals add up those rounded amounts.
 * SigBox builds each signature column, and the footer repeats company, title and period with page
 * numbering.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using PayrollApp.Models;
using QuestPDF.Fluent;
using QuestPDF.Helpers;
using QuestPDF.Infrastructure;
using static QuestPDF.Helpers.Colors;

namespace PayrollApp.Reports
{
    /// <summary>
    /// Tax &amp; Statutory Deductions Report generator using QuestPDF.
    /// Generates a PDF showing employee-level
    /// statutory deductions with employer and employee contributions.
    /// </summary>
    public static class TaxReportGenerator
    {
        /// <summary>
        /// Colour strings shared by every section, passed to QuestPDF's Background, FontColor and
        /// LineColor calls so headers, rows, totals and signatures stay consistent.
        /// </summary>
        private const string PrimaryHex  = "#1E3A5F";
        private const string BorderHex   = "#D1D9E6";
        private const string TextSecHex  = "#64748B";
        private const string BgLightHex  = "#F0F5FF";
        private const string SuccessHex  = "#059669";
        private const string DangerHex   = "#DC2626";

        /// <summary>
        /// Generates a Tax &amp; Statutory Deductions Report as a PDF file.
        /// </summary>
        public static void Generate(
            string filePath,
            List<PayrollEntry> entries,
            List<StatutoryScheme> schemes,
            PayrollPeriod period,
            string companyName,
            StatutoryScheme singleScheme = null)
        {
            // QuestPDF needs a license type set before a document is generated; this is a
            // process-wide static setting, so repeating it on every call changes nothing after the
            // first.
            QuestPDF.Settings.License = LicenseType.Community;

            // A single-scheme report is titled after that scheme's authority; otherwise a generic
            // title is used, and the footer repeats it too.
            string reportTitle = singleScheme != null
                ? $"{singleScheme.AuthorityName} — Statutory Compliance Report"
                : "Payroll Tax Report";

            // When singleScheme is given, its IsActive flag is not checked and the schemes list is
            // never read, so that list may be null in this case.
            var activeSchemes = singleScheme != null
                ? new List<StatutoryScheme> { singleScheme }
                : schemes.Where(s => s.IsActive).ToList();

            Document.Create(container =>
            {
                container.Page(page =>
                {
                    // Landscape leaves room for the seven-column detail tables.
                    page.Size(PageSizes.A4.Landscape());
                    page.Margin(36);
                    page.DefaultTextStyle(x => x.FontFamily("Arial").FontSize(9));

                    // ── Header ──────────────────────────────────────────
                    page.Content().Column(col =>
                    {
                        col.Item().Row(row =>
                        {
                            row.RelativeItem().Column(c =>
                            {
                                c.Item().Text(companyName)
                                    .Bold().FontSize(16).FontColor(PrimaryHex);
                                c.Item().Height(2);
                                c.Item().Text(reportTitle)
                                    .FontSize(11).FontColor(TextSecHex);
                            });
                            // A fixed 200-point block on the right; the left RelativeItem takes
                            // whatever width remains.
                            row.ConstantItem(200).AlignRight().Column(c =>
                            {
                                // A null period leaves the name and date range blank rather than
                                // throwing.
                                c.Item().Text(period?.Name ?? "")
                                    .Bold().FontSize(11).FontColor(PrimaryHex);
                                c.Item().Height(2);
                                c.Item().Text(period != null
                                    ? $"{period.StartDate:dd MMM yyyy}  –  {period.EndDate:dd MMM yyyy}"
                                    : "")
                                    .FontSize(9).FontColor(TextSecHex);
                                c.Item().Height(2);
                                // Uses local time at the moment of generation, so two runs over
                                // the same data produce different headers.
                                c.Item().Text($"Generated: {DateTime.Now:dd MMM yyyy  HH:mm}")
                                    .FontSize(8).FontColor(TextSecHex).Italic();
                            });
                        });

                        col.Item().Height(6);
                        col.Item().LineHorizontal(2).LineColor(PrimaryHex);
                        col.Item().Height(14);

                        // ── Scheme summary table (if multiple schemes) ───
                        if (singleScheme == null && activeSchemes.Count > 1)
                        {
                            col.Item().Text("Summary — All Authorities")
                                .Bold().FontSize(11).FontColor(PrimaryHex);
                            col.Item().Height(6);

                            col.Item().Table(table =>
                            {
                                table.ColumnsDefinition(cols =>
                                {
                                    // Relative weights 3:1:1:2:2:2 sum to 11, so the authority
                                    // column gets 3/11 of the width and each rate column 1/11.
                                    cols.RelativeColumn(3);
                                    cols.RelativeColumn(1);
                                    cols.RelativeColumn(1);
                                    cols.RelativeColumn(2);
                                    cols.RelativeColumn(2);
                                    cols.RelativeColumn(2);
                                });

                                table.Header(h =>
                                {
                                    // Cells in table.Header are repeated by QuestPDF at the top of
                                    // each page the table continues onto.
                                    foreach (var col_name in new[] { "Authority", "Emp. Rate", "Employer Rate", "Total Employee", "Total Employer", "Grand Total" })
                                        h.Cell().Background(PrimaryHex).Padding(6)
                                            .Text(col_name).FontColor(White).Bold().FontSize(8.5f);
                                });

                                // Toggled after each row to alternate the row background.
                                bool alt = false;
                                foreach (var scheme in activeSchemes)
                                {
                                    decimal totalGross = entries.Sum(e => e.GrossPay);
                                    // The summary adds up the same rounded per-row amounts as the
                                    // scheme's detail table, so both show the same totals.
                                    decimal totalEmp   = entries.Sum(e =>
                                        Math.Round(e.GrossPay * scheme.EmployeeRate / 100, 2));
                                    // Rounding uses Math.Round's default midpoint rule for
                                    // decimal, which rounds to even: an exact 0.125 becomes 0.12,
                                    // not 0.13.
                                    decimal totalErp   = entries.Sum(e =>
                                        Math.Round(e.GrossPay * scheme.EmployerRate / 100, 2));
                                    // The sum of the two rounded totals, matching the Total
                                    // Liability figure of the scheme's detail table.
                                    decimal grandTotal = totalEmp + totalErp;

                                    string bg = alt ? BgLightHex : "#FFFFFF";
                                    table.Cell().Background(bg).Padding(6)
                                        .Text(scheme.AuthorityName).FontSize(9).Bold();
                                    table.Cell().Background(bg).Padding(6).AlignRight()
                                        .Text($"{scheme.EmployeeRate:N2}%").FontSize(9);
                                    table.Cell().Background(bg).Padding(6).AlignRight()
                                        .Text($"{scheme.EmployerRate:N2}%").FontSize(9);
                                    table.Cell().Background(bg).Padding(6).AlignRight()
                                        .Text($"{totalEmp:N2}").FontSize(9).FontColor(DangerHex);
                                    table.Cell().Background(bg).Padding(6).AlignRight()
                                        .Text($"{totalErp:N2}").FontSize(9).FontColor(SuccessHex);
                                    table.Cell().Background(bg).Padding(6).AlignRight()
                                        .Text($"{grandTotal:N2}").FontSize(9).Bold().FontColor(PrimaryHex);
                                    alt = !alt;
                                }
                            });
                            col.Item().Height(20);
                        }

                        // ── Employee-level detail per scheme ──────────────
                        foreach (var scheme in activeSchemes)
                        {
                            col.Item().Text(scheme.AuthorityName)
                                .Bold().FontSize(11).FontColor(PrimaryHex);
                            // Description is optional; null, empty or whitespace-only text adds
                            // neither the spacer nor the line.
                            if (!string.IsNullOrWhiteSpace(scheme.Description))
                            {
                                col.Item().Height(2);
                                col.Item().Text(scheme.Description)
                                    .FontSize(8.5f).FontColor(TextSecHex).Italic();
                            }
                            col.Item().Height(6);

                            col.Item().Table(table =>
                            {
                                table.ColumnsDefinition(cols =>
                                {
                                    // Code has a fixed 70-point width; the other six columns share
                                    // the rest by weights 3:2:2:2:2:2.
                                    cols.ConstantColumn(70);   // Code
                                    cols.RelativeColumn(3);    // Name
                                    cols.RelativeColumn(2);    // Dept
                                    cols.RelativeColumn(2);    // Gross
                                    cols.RelativeColumn(2);    // Emp deduction
                                    cols.RelativeColumn(2);    // Employer contrib
                                    cols.RelativeColumn(2);    // Total
                                });

                                // Header row
                                table.Header(h =>
                                {
                                    // Each rate is printed on a second line of its column heading,
                                    // so readers see which percentage produced the column.
                                    foreach (var hdr in new[]
                                    {
                                        "Code", "Employee", "Department",
                                        "Gross Pay", $"Emp. Deduction\n({scheme.EmployeeRate:N2}%)",
                                        $"Employer Contrib.\n({scheme.EmployerRate:N2}%)",
                                        "Total Liability"
                                    })
                                    h.Cell()
                                        .Background(PrimaryHex)
                                        .Padding(5)
                                        .Text(hdr)
                                        .FontColor(White).Bold().FontSize(8);
                                });

                                bool alt = false;
                                // Rows are sorted by employee name; an entry with a null Employee
                                // has a null key, which the default string ordering places first,
                                // and its text cells print empty.
                                foreach (var e in entries.OrderBy(e => e.Employee?.FullName))
                                {
                                    string bg = alt ? BgLightHex : "#FFFFFF";
                                    decimal gross = e.GrossPay;
                                    // Example: gross 1,234.56 at an employee rate of 5.5 gives
                                    // 67.9008, rounded to 67.90; at an employer rate of 7.25 it
                                    // gives 89.5056, rounded to 89.51; the row total is 157.41.
                                    decimal empDed = Math.Round(gross * scheme.EmployeeRate / 100, 2);
                                    decimal erpCon = Math.Round(gross * scheme.EmployerRate / 100, 2);
                                    decimal total  = empDed + erpCon;

                                    // The table fills cells left to right, so each entry must add
                                    // exactly seven cells; one more or fewer would shift every
                                    // following cell into the wrong column.
                                    table.Cell().Background(bg).Padding(5)
                                        .Text(e.Employee?.EmployeeCode ?? "").FontSize(8.5f);
                                    table.Cell().Background(bg).Padding(5)
                                        .Text(e.Employee?.FullName ?? "").FontSize(8.5f);
                                    table.Cell().Background(bg).Padding(5)
                                        .Text(e.Employee?.Department ?? "").FontSize(8.5f).FontColor(TextSecHex);
                                    table.Cell().Background(bg).Padding(5).AlignRight()
                                        .Text(gross.ToString("N2")).FontSize(8.5f);
                                    table.Cell().Background(bg).Padding(5).AlignRight()
                                        .Text(empDed.ToString("N2")).FontSize(8.5f).FontColor(DangerHex);
                                    table.Cell().Background(bg).Padding(5).AlignRight()
                                        .Text(erpCon.ToString("N2")).FontSize(8.5f).FontColor(SuccessHex);
                                    table.Cell().Background(bg).Padding(5).AlignRight()
                                        .Text(total.ToString("N2")).FontSize(8.5f).Bold().FontColor(PrimaryHex);

                                    // Flips the stripe so the next employee row gets the other
                                    // background.
                                    alt = !alt;
                                }

                                // Totals row
                                decimal totalGross = entries.Sum(e => e.GrossPay);
                                // Uses the same per-entry rounding as the rows above, so each
                                // total equals the sum of the printed row values; with no entries
                                // every total is 0.00 and the table holds only the header and this
                                // row.
                                decimal totalEmp   = entries.Sum(e => Math.Round(e.GrossPay * scheme.EmployeeRate / 100, 2));
                                decimal totalErp   = entries.Sum(e => Math.Round(e.GrossPay * scheme.EmployerRate / 100, 2));
                                decimal grandTotal = totalEmp + totalErp;

                                // One cell spanning all seven columns draws the separator above
                                // the totals row.
                                table.Cell().ColumnSpan(7)
                                    .LineHorizontal(1).LineColor(PrimaryHex);

                                // The label spans Code, Employee and Department, so with the four
                                // figures after it the row fills exactly seven columns.
                                table.Cell().ColumnSpan(3).Background(BgLightHex).Padding(6)
                                    .Text("TOTAL").Bold().FontSize(9).FontColor(PrimaryHex);
                                table.Cell().Background(BgLightHex).Padding(6).AlignRight()
                                    .Text(totalGross.ToString("N2")).Bold().FontSize(9);
                                table.Cell().Background(BgLightHex).Padding(6).AlignRight()
                                    .Text(totalEmp.ToString("N2")).Bold().FontSize(9).FontColor(DangerHex);
                                table.Cell().Background(BgLightHex).Padding(6).AlignRight()
                                    .Text(totalErp.ToString("N2")).Bold().FontSize(9).FontColor(SuccessHex);
                                table.Cell().Background(BgLightHex).Padding(6).AlignRight()
                                    .Text(grandTotal.ToString("N2")).Bold().FontSize(10).FontColor(PrimaryHex);
                            });

                            // Space before the next scheme's heading, or before the signature
                            // block after the last scheme.
                            col.Item().Height(20);
                        }

                        // ── Signature block ───────────────────────────────
                        col.Item().Row(row =>
                        {
                            // Three equal-width boxes, since each SigBox adds RelativeItem(1),
                            // separated by fixed 40-point gaps.
                            SigBox(row, "Prepared By");
                            row.ConstantItem(40);
                            SigBox(row, "Finance Manager");
                            row.ConstantItem(40);
                            SigBox(row, "Authorised By");
                        });
                    });

                    // ── Footer ──────────────────────────────────────────
                    page.Footer().Row(row =>
                    {
                        // With a null period the last segment is empty and the line ends in a
                        // trailing separator.
                        row.RelativeItem()
                            .Text($"{companyName}  ·  {reportTitle}  ·  {period?.Name}")
                            .FontSize(7.5f).FontColor(TextSecHex).Italic();
                        // The current page number and total page count are filled in by QuestPDF
                        // at render time, once the page count is known.
                        row.ConstantItem(60).AlignRight()
                            .Text(txt =>
                            {
                                txt.Span("Page ").FontSize(7.5f).FontColor(TextSecHex);
                                txt.CurrentPageNumber().FontSize(7.5f).FontColor(TextSecHex);
                                txt.Span(" of ").FontSize(7.5f).FontColor(TextSecHex);
                                txt.TotalPages().FontSize(7.5f).FontColor(TextSecHex);
                            });
                    });
                });
            }).GeneratePdf(filePath);
        }

        /// <summary>
        /// Adds one equal-weight column to the row: a blank signing space underlined by a border,
        /// with its label centred below.
        /// </summary>
        private static void SigBox(RowDescriptor row, string label)
        {
            row.RelativeItem(1).Column(c =>
            {
                // The 40-point height leaves room for a handwritten signature above the bottom
                // border.
                c.Item().Height(40).BorderBottom(1).BorderColor("#94A3B8");
                c.Item().Height(4);
                c.Item().AlignCenter().Text(label).FontSize(8.5f).FontColor(TextSecHex);
            });
        }
    }
}
