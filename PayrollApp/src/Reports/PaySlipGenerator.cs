/*
 * Renders one employee's pay slip as a single-page-layout A4 PDF with QuestPDF and writes it to
 * the given file path. Generate first splits the compensation list into allowances and fixed
 * deductions, keeps only active statutory schemes with a positive employee rate, and works out
 * statutory totals from gross pay. It then builds one column from top to bottom: header, employee
 * details, attendance figures, an earnings and deductions table, an optional statutory table, the
 * net pay banners, signatures and footer. The private helpers add cells or items to the row and
 * table descriptors that Generate passes in, share the static colour palette, and Fmt formats the
 * money amounts.
 */
using QuestPDF.Fluent;
using QuestPDF.Helpers;
using QuestPDF.Infrastructure;
using PayrollApp.Models;
using System;
using System.Collections.Generic;
using System.Linq;

namespace PayrollApp.Reports
{
    /// <summary>
    /// Stateless static class: apart from the read-only palette, every value comes from the
    /// arguments of one Generate call.
    /// </summary>
    public static class PaySlipGenerator
    {
        // ------------------------------------------------------------------ //
        // Palette (hex strings)                                                //
        // ------------------------------------------------------------------ //
        private static readonly string PrimaryHex = "#1E3A5F";
        /// <summary>
        /// Hex colours passed straight to QuestPDF. Success marks earnings and employer
        /// contributions, Danger marks deductions, Warn marks the statutory section, and TextSec is
        /// used for labels and for "—" placeholders.
        /// </summary>
        private static readonly string SuccessHex = "#059669";
        private static readonly string DangerHex  = "#DC2626";
        private static readonly string WarnHex    = "#B45309";
        private static readonly string BgLightHex = "#F0F5FF";
        private static readonly string BgWarnHex  = "#FFFBEB";
        private static readonly string BorderHex  = "#E2E8F0";
        private static readonly string TextSecHex = "#64748B";

        /// <summary>
        /// entry, settings and compensations are dereferenced without checks and must not be null.
        /// period, entry.Employee and schemes may be null, and each has a fallback below.
        /// </summary>
        public static void Generate(
            string filePath,
            PayrollEntry entry,
            PayrollPeriod period,
            AppSettings settings,
            List<EmployeeCompensation> compensations,
            List<StatutoryScheme> schemes = null)
        {
            // Sets QuestPDF's global licence before the document is built. It is repeated on every
            // call, so Generate can be the first QuestPDF call in the process.
            QuestPDF.Settings.License = LicenseType.Community;
            var employee  = entry.Employee;
            // Compensations of any other type are dropped and appear nowhere on the slip.
            var allowances  = compensations.Where(c => c.Type == CompensationType.Allowance).ToList();
            var fixedDeds   = compensations.Where(c => c.Type == CompensationType.Deduction).ToList();
            // A scheme with EmployeeRate of 0 is filtered out even if its EmployerRate is
            // positive, so its employer share is neither listed nor counted. A null schemes
            // argument becomes an empty list, which hides the whole statutory section.
            var activeSchemes = schemes?.Where(s => s.IsActive && s.EmployeeRate > 0).ToList()
                                ?? new List<StatutoryScheme>();
            // Gross pay is taken as stored on the entry and is not re-derived from the rows
            // printed below.
            decimal grossPay = entry.GrossPay;
            // Non-statutory deduction total for the totals row. It uses entry.TotalDeductionsFixed
            // instead of summing the fixedDeds rows, and it adds every field whether or not its
            // row is printed.
            decimal totalStdDed = entry.LateDeduction + entry.EarlyLeaveDeduct
                                + entry.AbsenceDeduction + entry.OtherDeductions
                                + entry.TotalDeductionsFixed;
            // Each scheme is rounded to 2 decimals before summing, so the total matches the
            // rounded rows at the statutory table. Example: gross 1234.56 at 2.5% gives 30.864,
            // which rounds to 30.86. decimal Math.Round defaults to round-half-to-even, so 0.125
            // becomes 0.12.
            decimal totalStatutoryDed = activeSchemes.Sum(s => Math.Round(grossPay * s.EmployeeRate / 100m, 2));
            decimal totalStatutoryEmpl = activeSchemes.Sum(s => Math.Round(grossPay * s.EmployerRate / 100m, 2));
            // Example: NetPay 1100.00 with statutory rows of 30.86 and 14.64 gives 1054.50. This
            // value is only printed when at least one active scheme exists.
            decimal netAfterStatutory = entry.NetPay - totalStatutoryDed;

            // The lambda only describes the layout. GeneratePdf at the end renders it and writes
            // filePath, and any file or layout exception reaches the caller.
            Document.Create(container =>
            {
                container.Page(page =>
                {
                    page.Size(PageSizes.A4);
                    // QuestPDF measures in points, so this is a half-inch margin on every side.
                    page.Margin(36);
                    page.DefaultTextStyle(x => x.FontSize(9).FontFamily("Arial"));

                    // ============================================================ //
                    //  CONTENT                                                       //
                    // ============================================================ //
                    page.Content().Column(col =>
                    {
                        // ---- HEADER ---------------------------------------------- //
                        col.Item().Row(row =>
                        {
                            // Takes whatever width is left after the 170-point period box on the
                            // right.
                            row.RelativeItem().Column(c =>
                            {
                                // Falls back to "My Company" only here. The footer interpolates
                                // settings.CompanyName directly, so a null name prints as an empty
                                // string there.
                                c.Item().Text(settings.CompanyName ?? "My Company")
                                    .FontSize(20).Bold().FontColor(PrimaryHex);
                                c.Item().PaddingTop(2).Text("Pay Slip")
                                    .FontSize(11).FontColor(TextSecHex);
                            });
                            row.ConstantItem(170).Column(c =>
                            {
                                c.Item().Background(PrimaryHex).Padding(12).Column(inner =>
                                {
                                    // With a null period the name falls back to "Pay Period". Both
                                    // interpolated dates format as empty, leaving only the dash.
                                    inner.Item().Text(period?.Name ?? "Pay Period")
                                        .FontSize(11).Bold().FontColor(Colors.White);
                                    inner.Item().PaddingTop(4).Text(
                                        $"{period?.StartDate:dd MMM yyyy}  –  {period?.EndDate:dd MMM yyyy}")
                                        .FontSize(8).FontColor("#BFDBFE");
                                    // If period is null the whole ?. chain is null, so an empty
                                    // line is printed instead of the cycle.
                                    inner.Item().PaddingTop(2).Text(period?.Cycle.ToString() ?? "")
                                        .FontSize(8).FontColor("#BFDBFE");
                                });
                            });
                        });

                        col.Item().PaddingVertical(10).LineHorizontal(1).LineColor(BorderHex);

                        // ---- EMPLOYEE INFO --------------------------------------- //
                        col.Item().Background(BgLightHex).Padding(12).Row(row =>
                        {
                            // Six RelativeItem cells split the row width equally. Each value falls
                            // back to "—" only when it is null, so an empty string prints blank.
                            InfoCell(row, "Employee Name",  employee?.FullName   ?? "—");
                            InfoCell(row, "Employee Code",  employee?.EmployeeCode ?? "—");
                            // Uses IsNullOrWhiteSpace instead of ??, so an empty or blank ID also
                            // shows "—".
                            InfoCell(row, "National ID",    string.IsNullOrWhiteSpace(employee?.NationalId) ? "—" : employee.NationalId);
                            InfoCell(row, "Department",     employee?.Department ?? "—");
                            InfoCell(row, "Position",       employee?.Position   ?? "—");
                            // This is the entry's own generation date. The footer stamps the time
                            // the PDF is rendered.
                            InfoCell(row, "Generated",      entry.GeneratedAt.ToString("dd MMM yyyy"));
                        });

                        col.Item().PaddingVertical(10).LineHorizontal(1).LineColor(BorderHex);

                        // ---- ATTENDANCE SUMMARY ---------------------------------- //
                        col.Item().Text("Attendance Summary")
                            .FontSize(10).Bold().FontColor(PrimaryHex);

                        col.Item().PaddingTop(6).Row(row =>
                        {
                            // Six equal-width boxes. The formats differ by field: hours to 1
                            // decimal, late minutes rounded to whole minutes, overtime to 2
                            // decimals.
                            StatBox(row, "Days Present",  entry.DaysPresent.ToString());
                            StatBox(row, "Days Absent",   entry.DaysAbsent.ToString());
                            StatBox(row, "Days Leave",    entry.DaysLeave.ToString());
                            StatBox(row, "Worked (h)",    $"{entry.TotalWorkedHours:F1}");
                            StatBox(row, "Late (min)",    $"{entry.TotalLateMinutes:F0}");
                            StatBox(row, "OT (h)",        $"{entry.TotalOvertimeHours:F2}");
                        });

                        col.Item().PaddingVertical(10).LineHorizontal(1).LineColor(BorderHex);

                        // ---- EARNINGS & DEDUCTIONS TABLE ------------------------- //
                        col.Item().Text("Earnings & Deductions")
                            .FontSize(10).Bold().FontColor(PrimaryHex);

                        col.Item().PaddingTop(6).Table(table =>
                        {
                            table.ColumnsDefinition(cols =>
                            {
                                // A 3:1:1 ratio gives the description 60% of the width and each
                                // amount column 20%.
                                cols.RelativeColumn(3);
                                cols.RelativeColumn(1);
                                cols.RelativeColumn(1);
                            });

                            // Supplies exactly three header cells to match the three columns
                            // defined above.
                            TableHeader(table, "Description", "Earnings", "Deductions");

                            // Alternates row shading. false gives white and true gives the light
                            // blue background, so the first row is always white.
                            bool even = false;

                            // -- Earnings rows -- //
                            TableRow(table, "Basic Salary",
                                Fmt(entry.BasePay), "—", even);
                            even = !even;

                            // Basic salary is always printed. Overtime and bonus rows appear only
                            // for positive amounts, and "even" flips only when a row is actually
                            // added.
                            if (entry.OvertimePay > 0)
                            {
                                TableRow(table, $"Overtime Pay  ({entry.TotalOvertimeHours:F2} h)",
                                    Fmt(entry.OvertimePay), "—", even);
                                even = !even;
                            }

                            if (entry.OtherBonuses > 0)
                            {
                                TableRow(table, "Other Bonuses",
                                    Fmt(entry.OtherBonuses), "—", even);
                                even = !even;
                            }

                            // One row per allowance under its CategoryLabel, printed even when the
                            // amount is zero.
                            foreach (var c in allowances)
                            {
                                TableRow(table, c.CategoryLabel, Fmt(c.Amount), "—", even);
                                even = !even;
                            }

                            // -- Separator -- //
                            TableSeparator(table);

                            // -- Deductions rows -- //
                            even = false;

                            // Shading restarts from white after the separator. Each deduction row
                            // is printed only when its amount is positive, but totalStdDed still
                            // includes zero or negative fields.
                            if (entry.LateDeduction > 0)
                            {
                                TableRow(table,
                                    $"Late Deduction  ({entry.TotalLateMinutes:F0} min)",
                                    "—", Fmt(entry.LateDeduction), even);
                                even = !even;
                            }

                            if (entry.EarlyLeaveDeduct > 0)
                            {
                                TableRow(table,
                                    $"Early Leave  ({entry.TotalEarlyLeave:F0} min)",
                                    "—", Fmt(entry.EarlyLeaveDeduct), even);
                                even = !even;
                            }

                            if (entry.AbsenceDeduction > 0)
                            {
                                TableRow(table,
                                    $"Absence Deduction  ({entry.DaysAbsent} day(s))",
                                    "—", Fmt(entry.AbsenceDeduction), even);
                                even = !even;
                            }

                            if (entry.OtherDeductions > 0)
                            {
                                TableRow(table, "Other Deductions", "—", Fmt(entry.OtherDeductions), even);
                                even = !even;
                            }

                            // The totals row after this loop shows entry.GrossPay as the earnings
                            // total, not a sum of the rows above.
                            foreach (var d in fixedDeds)
                            {
                                TableRow(table, d.CategoryLabel, "—", Fmt(d.Amount), even);
                                even = !even;
                            }

                            // -- Totals row -- //
                            TableTotalsRow(table,
                                $"TOTAL EARNINGS:  {Fmt(entry.GrossPay)}",
                                $"TOTAL DEDUCTIONS:  {Fmt(totalStdDed)}");
                        });

                        // ---- STATUTORY DEDUCTIONS TABLE -------------------------- //
                        if (activeSchemes.Count > 0)
                        {
                            // Section heading with the gross figure that every statutory amount
                            // below is calculated from.
                            col.Item().PaddingTop(10).PaddingBottom(4).Row(hdr =>
                            {
                                hdr.RelativeItem().Text("Statutory Deductions")
                                    .FontSize(10).Bold().FontColor(WarnHex);
                                hdr.ConstantItem(220).AlignRight().Text(
                                    "Based on Gross Pay: " + Fmt(grossPay))
                                    .FontSize(8.5f).Italic().FontColor(TextSecHex);
                            });

                            col.Item().Table(table =>
                            {
                                table.ColumnsDefinition(cols =>
                                {
                                    // Five columns with the authority name at 3 parts and each
                                    // rate or amount at 1 part of the width.
                                    cols.RelativeColumn(3);
                                    cols.RelativeColumn(1);
                                    cols.RelativeColumn(1);
                                    cols.RelativeColumn(1);
                                    cols.RelativeColumn(1);
                                });

                                table.Header(h =>
                                {
                                    // The five labels fill the five columns in order. The foreach
                                    // has no braces, so only the following cell call repeats.
                                    foreach (var col2 in new[] { "Authority", "Emp. Rate", "Employee Deduction", "Empl. Rate", "Employer Contribution" })
                                    h.Cell().Background(WarnHex).Padding(5)
                                        .Text(col2).FontSize(8).Bold().FontColor(Colors.White);
                                });

                                // Alternating rows
                                bool even = false;
                                foreach (var s in activeSchemes)
                                {
                                    // Uses the same rounding formula as the totals at the top of
                                    // Generate, so the printed rows add up exactly to the totals
                                    // row.
                                    decimal empAmt = Math.Round(grossPay * s.EmployeeRate / 100m, 2);
                                    decimal emplAmt = Math.Round(grossPay * s.EmployerRate / 100m, 2);
                                    // Shading alternates between the pale amber background and
                                    // white, starting with white.
                                    string rowBg = even ? BgWarnHex : "#FFFFFF";

                                    table.Cell().Background(rowBg).PaddingLeft(8).Padding(5)
                                        .Text(s.AuthorityName).FontSize(8.5f);
                                    // A rate of 2.5 prints as "2.50%". N2 uses the current
                                    // culture's separators, like Fmt.
                                    table.Cell().Background(rowBg).Padding(5).AlignRight()
                                        .Text($"{s.EmployeeRate:N2}%").FontSize(8.5f).FontColor(TextSecHex);
                                    table.Cell().Background(rowBg).Padding(5).AlignRight()
                                        .Text(Fmt(empAmt)).FontSize(8.5f).FontColor(DangerHex);
                                    table.Cell().Background(rowBg).Padding(5).AlignRight()
                                        .Text($"{s.EmployerRate:N2}%").FontSize(8.5f).FontColor(TextSecHex);
                                    table.Cell().Background(rowBg).Padding(5).AlignRight()
                                        .Text(Fmt(emplAmt)).FontSize(8.5f).FontColor(SuccessHex);

                                    even = !even;
                                }

                                // Totals row
                                table.Cell().Background(BgWarnHex).PaddingLeft(8).Padding(5).Text("TOTAL STATUTORY").FontSize(8.5f).Bold().FontColor(WarnHex);
                                // The rate columns are left empty in the totals row so that only
                                // the amount columns show sums.
                                table.Cell().Background(BgWarnHex).Padding(5).AlignRight().Text("").FontSize(8.5f);
                                table.Cell().Background(BgWarnHex).Padding(5).AlignRight().Text(Fmt(totalStatutoryDed)).FontSize(8.5f).Bold().FontColor(DangerHex);
                                table.Cell().Background(BgWarnHex).Padding(5).AlignRight().Text("").FontSize(8.5f);
                                table.Cell().Background(BgWarnHex).Padding(5).AlignRight().Text(Fmt(totalStatutoryEmpl)).FontSize(8.5f).Bold().FontColor(SuccessHex);
                            });
                        }

                        col.Item().PaddingVertical(10).LineHorizontal(1).LineColor(BorderHex);

                        // ---- NET PAY BANNERS -------------------------------------- //
                        if (activeSchemes.Count > 0)
                        {
                            // NET PAY before statutory (informational)
                            col.Item().Background("#475569").Padding(10).Row(row =>
                            {
                                // A grey informational banner showing the entry's net pay before
                                // statutory deductions are taken off.
                                row.RelativeItem().Text("NET PAY (before statutory)")
                                    .FontSize(10).FontColor("#CBD5E1");
                                row.ConstantItem(180).AlignRight()
                                    .Text(Fmt(entry.NetPay)).FontSize(12).Bold().FontColor(Colors.White);
                            });
                            // HERO: NET AFTER STATUTORY
                            col.Item().Height(4);
                            // The main banner shows NetPay minus the employee statutory total. The
                            // employer total is printed underneath as a separate note and is not
                            // subtracted.
                            col.Item().Background(PrimaryHex).Padding(14).Row(row =>
                            {
                                row.RelativeItem().Column(c =>
                                {
                                    c.Item().Text("NET PAY").FontSize(13).Bold().FontColor(Colors.White);
                                    c.Item().PaddingTop(2).Text("(after statutory deductions)")
                                        .FontSize(8).FontColor("#BFDBFE");
                                });
                                row.ConstantItem(200).AlignRight().Text(Fmt(netAfterStatutory))
                                    .FontSize(16).Bold().FontColor("#93C5FD");
                            });
                            // Employer contribution note
                            col.Item().PaddingTop(5).Text(
                                $"Employer statutory contribution: {Fmt(totalStatutoryEmpl)}  (company cost, not deducted from employee)")
                                .FontSize(8).FontColor(TextSecHex).Italic();
                        }
                        else
                        {
                            // With no active schemes, entry.NetPay is shown unchanged as the only
                            // net figure.
                            col.Item().Background(PrimaryHex).Padding(14).Row(row =>
                            {
                                row.RelativeItem().Text("NET PAY").FontSize(13).Bold().FontColor(Colors.White);
                                row.ConstantItem(180).AlignRight().Text(Fmt(entry.NetPay))
                                    .FontSize(16).Bold().FontColor("#93C5FD");
                            });
                        }

                        // An empty item used only as vertical space before the signatures.
                        col.Item().PaddingVertical(10);

                        // ---- SIGNATURES ------------------------------------------ //
                        col.Item().Row(row =>
                        {
                            SignatureBox(row, "Employee Signature");
                            // A fixed 40-point gap between the two signature boxes, which share
                            // the remaining width equally.
                            row.ConstantItem(40);
                            SignatureBox(row, "Authorised By");
                        });

                        // ---- FOOTER ---------------------------------------------- //
                        col.Item().PaddingTop(14).AlignCenter().Text(
                            $"Generated on {DateTime.Now:dd MMM yyyy  HH:mm}  ·  {settings.CompanyName}")
                            .FontSize(7.5f).FontColor(TextSecHex).Italic();
                    });
                });
            }).GeneratePdf(filePath);
        }

        // ------------------------------------------------------------------ //
        // Helpers
        // ------------------------------------------------------------------ //

        private static void InfoCell(RowDescriptor row, string label, string value)
        {
            // RelativeItem gives each of the six employee cells an equal share of the row.
            row.RelativeItem().Column(c =>
            {
                c.Item().Text(label).FontSize(7.5f).FontColor(TextSecHex);
                c.Item().PaddingTop(2).Text(value).FontSize(9).Bold();
            });
        }

        private static void StatBox(RowDescriptor row, string label, string value)
        {
            // A bordered box with a small grey label above a larger value in the primary colour.
            row.RelativeItem().Border(0.5f).BorderColor(BorderHex).Padding(8).Column(c =>
            {
                c.Item().Text(label).FontSize(7.5f).FontColor(TextSecHex);
                c.Item().PaddingTop(3).Text(value).FontSize(11).Bold().FontColor(PrimaryHex);
            });
        }

        /// <summary>
        /// Right-aligns the second and third headers to line up with the right-aligned amounts in
        /// TableRow.
        /// </summary>
        private static void TableHeader(TableDescriptor table, string col1, string col2, string col3)
        {
            table.Header(h =>
            {
                h.Cell().Background(PrimaryHex).Padding(6).Text(col1).FontSize(8.5f).Bold().FontColor(Colors.White);
                h.Cell().Background(PrimaryHex).Padding(6).AlignRight().Text(col2).FontSize(8.5f).Bold().FontColor(Colors.White);
                h.Cell().Background(PrimaryHex).Padding(6).AlignRight().Text(col3).FontSize(8.5f).Bold().FontColor(Colors.White);
            });
        }

        private static void TableRow(
            TableDescriptor table, string desc, string earnings, string deductions, bool isEven)
        {
            // The earnings and deductions colours are chosen by comparing the text to the "—"
            // placeholder. Any other text, including "0.00", is coloured green or red.
            string bg = isEven ? BgLightHex : "#FFFFFF";
            table.Cell().Background(bg).Padding(5).PaddingLeft(8)
                .Text(desc).FontSize(8.5f);
            table.Cell().Background(bg).Padding(5).AlignRight()
                .Text(earnings).FontSize(8.5f)
                .FontColor(earnings == "—" ? TextSecHex : SuccessHex);
            table.Cell().Background(bg).Padding(5).AlignRight()
                .Text(deductions).FontSize(8.5f)
                .FontColor(deductions == "—" ? TextSecHex : DangerHex);
        }

        /// <summary>Thin separator row between earnings and deductions sections.</summary>
        private static void TableSeparator(TableDescriptor table)
        {
            // Adds three line cells to fill exactly one row of the three-column table. With a
            // different column count the lines would spill into the next row.
            for (int i = 0; i < 3; i++)
                table.Cell().LineHorizontal(0.5f).LineColor(BorderHex);
        }

        private static void TableTotalsRow(TableDescriptor table, string earningsLabel, string deductionsLabel)
        {
            // An empty first cell keeps both total labels under their own amount columns.
            table.Cell().Background(BgLightHex).Padding(6).PaddingLeft(8).Text("").FontSize(8.5f);
            table.Cell().Background(BgLightHex).Padding(6).AlignRight()
                .Text(earningsLabel).FontSize(8.5f).Bold().FontColor(SuccessHex);
            table.Cell().Background(BgLightHex).Padding(6).AlignRight()
                .Text(deductionsLabel).FontSize(8.5f).Bold().FontColor(DangerHex);
        }

        private static void SignatureBox(RowDescriptor row, string label)
        {
            row.RelativeItem().Column(c =>
            {
                // A 40-point blank area whose bottom border serves as the line for the signature.
                c.Item().Height(40).BorderBottom(1).BorderColor("#94A3B8");
                c.Item().PaddingTop(4).Text(label).FontSize(8).FontColor(TextSecHex).AlignCenter();
            });
        }

        /// <summary>
        /// Formats with two decimals and group separators from the current culture, for example
        /// 1234.5 becomes "1,234.50" under en-US.
        /// </summary>
        private static string Fmt(decimal amount) => amount.ToString("N2");
    }
}
