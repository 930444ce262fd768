/*
 * Renders a final settlement statement for a departing employee as an A4 PDF with QuestPDF and
 * writes it straight to the given file path. Generate first derives the EOSB total, the monthly
 * package and the length of service, and then builds the page from top to bottom: header, employee
 * info boxes, salary package table, EOSB table or placeholder, total-due band, signature lines and
 * a footer. The private helpers add repeated cell layouts to the row or table descriptor they are
 * given. The only state they share is the colour constants.
 */
using PayrollApp.Models;
using QuestPDF.Fluent;
using QuestPDF.Helpers;
using QuestPDF.Infrastructure;
using System;
using System.Collections.Generic;
using System.Linq;

namespace PayrollApp.Reports
{
    public static class FinalSettlementGenerator
    {
        // ── Palette — Light-theme Blue Professional ───────────────────────────
        private const string PrimaryHex = "#1E3A5F";
        /// <summary>
        /// Hex colours shared by Generate and the helpers, so the header, tables and footer stay
        /// visually consistent.
        /// </summary>
        private const string BorderHex = "#D1D9E6";
        private const string TextSecHex = "#64748B";
        private const string BgLightHex = "#F0F5FF";
        private const string SuccessHex = "#059669";
        private const string DangerHex = "#DC2626";

        // ─────────────────────────────────────────────────────────────────────
        public static void Generate(
            string filePath,
            Employee employee,
            List<EosbItem> eosbItems,
            decimal totalAllowances,
            DateTime terminationDate,
            string companyName)
        {
            // QuestPDF needs a license type set before a document is generated. This is a
            // process-wide static setting, so it is assigned on every call.
            QuestPDF.Settings.License = LicenseType.Community;
            // An empty list gives 0, which is the figure printed both under the EOSB table and in
            // the total-due band.
            decimal totalEosb = eosbItems.Sum(i => i.Amount);
            // The package is shown only in the salary table and is not added to the amount due.
            decimal totalPackage = employee.MonthlySalary + totalAllowances;

            // compute service length
            int years = 0, months = 0, days = 0;
            // Counts whole years, then whole months, then leftover days. Years and months are
            // always added to a fixed base rather than stepped one at a time, so month-end
            // clamping (a 31 Jan start) does not build up. Example: hire 15 Mar 2020 and
            // termination 10 Jun 2023 gives years 3, months 2 (15 May 2023) and days 26, so
            // totalMonths is 38.
            var cur = employee.HireDate;
            while (cur.AddYears(years + 1) <= terminationDate) years++;
            cur = cur.AddYears(years);
            while (cur.AddMonths(months + 1) <= terminationDate) months++;
            cur = cur.AddMonths(months);
            // If termination falls before the hire date, both loops run zero times and this
            // difference is negative. Time-of-day parts can shorten the count because .Days
            // truncates.
            days = (terminationDate - cur).Days;
            int totalMonths = years * 12 + months;

            // The whole layout is built inside this lambda, and GeneratePdf renders and writes the
            // file only at the end.
            Document.Create(container =>
            {
                container.Page(page =>
                {
                    page.Size(PageSizes.A4);
                    page.Margin(50);
                    // Every text below inherits 10pt Arial unless it sets its own size or font.
                    page.DefaultTextStyle(x => x.FontSize(10).FontFamily("Arial"));

                    // ── BODY ──────────────────────────────────────────────────
                    page.Content().Column(col =>
                    {
                        // HEADER
                        col.Item().Row(row =>
                        {
                            // The relative item takes whatever width remains after the 160pt date
                            // and status column.
                            row.RelativeItem().Column(c =>
                            {
                                c.Item().Text(companyName).FontSize(18).Bold().FontColor(PrimaryHex);
                                c.Item().Height(2);
                                c.Item().Text("FINAL SETTLEMENT STATEMENT").FontSize(11).FontColor(TextSecHex);
                            });
                            row.ConstantItem(160).AlignRight().Column(c =>
                            {
                                // The header uses today's date, not terminationDate, so it shows
                                // when the statement was produced.
                                c.Item().Text($"Date: {DateTime.Today:dd MMM yyyy}").FontSize(9).FontColor(TextSecHex).Italic();
                                c.Item().Height(4);
                                c.Item().Background("#FEF2F2").Border(0.5f).BorderColor("#FECACA")
                                    .Padding(6)
                                    .Text("TERMINATED").FontSize(10).Bold().FontColor(DangerHex);
                            });
                        });

                        col.Item().Height(6);
                        col.Item().LineHorizontal(2).LineColor(PrimaryHex);
                        col.Item().Height(16);

                        // EMPLOYEE INFO BOX
                        col.Item()
                           .Background(BgLightHex).Border(0.5f).BorderColor(BorderHex).Padding(12)
                           .Row(row =>
                           {
                               // Five relative cells split this box evenly, while the next box has
                               // four cells, so its columns are wider.
                               InfoCell(row, "Full Name", employee.FullName);
                               InfoCell(row, "Employee ID", employee.EmployeeCode);
                               InfoCell(row, "National ID", employee.NationalId);
                               InfoCell(row, "Nationality", employee.Nationality);
                               InfoCell(row, "Job Title", employee.Position);
                           });

                        col.Item().Height(6);

                        col.Item()
                           .Background(BgLightHex).Border(0.5f).BorderColor(BorderHex).Padding(12)
                           .Row(row =>
                           {
                               InfoCell(row, "Date of Joining", employee.HireDate.ToString("dd MMM yyyy"));
                               InfoCell(row, "Last Working Day", terminationDate.ToString("dd MMM yyyy"));
                               InfoCell(row, "Service Length", $"{years}y  {months}m  {days}d  ({totalMonths} months)");
                               // N2 formats with two decimals and the current culture's
                               // separators, and adds no currency symbol.
                               InfoCell(row, "Last Basic Salary", $"{employee.MonthlySalary:N2}");
                           });

                        col.Item().Height(18);

                        // SALARY PACKAGE
                        col.Item().Text("Salary Package").FontSize(11).Bold().FontColor(PrimaryHex);
                        col.Item().Height(6);

                        col.Item().Table(table =>
                        {
                            // Gives a 3:2 width ratio. TableHeader and SalaryRow fill exactly
                            // these two columns per row.
                            table.ColumnsDefinition(cols => { cols.RelativeColumn(3); cols.RelativeColumn(2); });
                            // QuestPDF repeats table headers when a table breaks across pages.
                            TableHeader(table, "Component", "Amount");
                            SalaryRow(table, "Basic Salary", $"{employee.MonthlySalary:N2}", false);
                            // The flag is set by hand here to shade the second row, which matches
                            // the alternation in the EOSB table.
                            SalaryRow(table, "Total Allowances", $"{totalAllowances:N2}", true);
                            // Cells fill the grid in order, so this full-width rule takes a whole
                            // row, and the two total cells start a fresh row.
                            table.Cell().ColumnSpan(2).LineHorizontal(1).LineColor(PrimaryHex);
                            table.Cell().Background(BgLightHex).Padding(7).PaddingLeft(12)
                                  .Text("TOTAL MONTHLY PACKAGE").FontSize(10).Bold().FontColor(PrimaryHex);
                            table.Cell().Background(BgLightHex).Padding(7).AlignRight()
                                  .Text($"{totalPackage:N2}").FontSize(10).Bold().FontColor(PrimaryHex);
                        });

                        col.Item().Height(18);

                        // EOSB
                        col.Item().Text("End-of-Service Benefits (EOSB)").FontSize(11).Bold().FontColor(PrimaryHex);
                        col.Item().Height(6);

                        // With no items there is a note instead of a table, and the total-due band
                        // below still shows 0.00.
                        if (eosbItems.Count == 0)
                        {
                            col.Item()
                               .Background("#F9FAFB").Border(0.5f).BorderColor(BorderHex)
                               .Padding(12).Text("No EOSB items recorded.").FontColor(TextSecHex).Italic();
                        }
                        else
                        {
                            col.Item().Table(table =>
                            {
                                table.ColumnsDefinition(cols =>
                                {
                                    cols.RelativeColumn(2); cols.RelativeColumn(3); cols.RelativeColumn(2);
                                });
                                table.Header(h =>
                                {
                                    h.Cell().Background(PrimaryHex).Padding(6).PaddingLeft(10).Text("Item").FontSize(9).Bold().FontColor(Colors.White);
                                    h.Cell().Background(PrimaryHex).Padding(6).Text("Description").FontSize(9).Bold().FontColor(Colors.White);
                                    h.Cell().Background(PrimaryHex).Padding(6).AlignRight().Text("Amount").FontSize(9).Bold().FontColor(Colors.White);
                                });

                                // Starts false, so the first item row is white and the shading
                                // alternates after it.
                                bool even = false;
                                foreach (var item in eosbItems)
                                {
                                    var bg = even ? BgLightHex : "#FFFFFF";
                                    // Null names and descriptions render as blank cells rather
                                    // than failing.
                                    table.Cell().Background(bg).Padding(6).PaddingLeft(10).Text(item.CustomName ?? "").FontSize(9.5f);
                                    table.Cell().Background(bg).Padding(6).Text(item.Description ?? "")
                                         .FontSize(9.5f).FontColor(TextSecHex);
                                    table.Cell().Background(bg).Padding(6).AlignRight().Text($"{item.Amount:N2}").FontSize(9.5f);
                                    even = !even;
                                }

                                table.Cell().ColumnSpan(3).LineHorizontal(1).LineColor(PrimaryHex);
                                // The label spans the first two columns, so the total lines up
                                // under the Amount column.
                                table.Cell().ColumnSpan(2).Background(BgLightHex).Padding(7).PaddingLeft(10)
                                      .Text("TOTAL EOSB").FontSize(10).Bold().FontColor(PrimaryHex);
                                table.Cell().Background(BgLightHex).Padding(7).AlignRight()
                                      .Text($"{totalEosb:N2}").FontSize(10).Bold().FontColor(PrimaryHex);
                            });
                        }

                        col.Item().Height(18);

                        // TOTAL DUE 
                        col.Item()
                           .Background(PrimaryHex).Padding(14)
                           .Row(row =>
                           {
                               row.RelativeItem().Text("TOTAL AMOUNT DUE")
                                  .FontSize(13).Bold().FontColor(Colors.White);
                               // The amount due shown is the EOSB sum alone. The salary package is
                               // not included.
                               row.ConstantItem(180).AlignRight()
                                  .Text($"{totalEosb:N2}")
                                  .FontSize(16).Bold().FontColor("#93C5FD");
                           });

                        col.Item().Height(30);

                        // SIGNATURES
                        col.Item().Row(row =>
                        {
                            SigBox(row, "Employee Signature");
                            // Fixed 30pt gaps, with the three signature boxes sharing the rest of
                            // the width equally.
                            row.ConstantItem(30);
                            SigBox(row, "HR Manager");
                            row.ConstantItem(30);
                            SigBox(row, "Finance / Approver");
                        });
                    });

                    // ── FOOTER 
                    page.Footer().Column(col =>
                    {
                        col.Item().LineHorizontal(0.5f).LineColor(BorderHex);
                        col.Item().Height(5);
                        // The footer repeats on every page and takes its date from the clock at
                        // render time.
                        col.Item().AlignCenter()
                           .Text($"{companyName}  ·  Final Settlement  ·  {DateTime.Now:dd MMM yyyy}")
                           .FontSize(7.5f).FontColor(TextSecHex).Italic();
                    });
                });
            }).GeneratePdf(filePath);
        }

        // ── helpers ───────────────────────────────────────────────────────────

        private static void InfoCell(RowDescriptor row, string label, string value)
        {
            // Each call appends one equally weighted relative item to the row, so the row's width
            // is split among however many cells are added. A null value shows an em dash.
            row.RelativeItem().Column(c =>
            {
                c.Item().Text(label).FontSize(8).FontColor(TextSecHex);
                c.Item().Height(2);
                c.Item().Text(value ?? "—").FontSize(9.5f).Bold();
            });
        }

        /// <summary>
        /// Defines a two-cell header row, with the second label right-aligned to sit over the
        /// amount column.
        /// </summary>
        private static void TableHeader(TableDescriptor table, string col1, string col2)
        {
            table.Header(h =>
            {
                h.Cell().Background(PrimaryHex).Padding(7).PaddingLeft(12)
                  .Text(col1).FontSize(9).Bold().FontColor(Colors.White);
                h.Cell().Background(PrimaryHex).Padding(7).AlignRight()
                  .Text(col2).FontSize(9).Bold().FontColor(Colors.White);
            });
        }

        /// <summary>
        /// Adds exactly one row to a two-column table. The even flag picks the light-blue or white
        /// background.
        /// </summary>
        private static void SalaryRow(TableDescriptor table, string label, string amount, bool even)
        {
            var bg = even ? BgLightHex : "#FFFFFF";
            table.Cell().Background(bg).Padding(7).PaddingLeft(12).Text(label).FontSize(9.5f);
            table.Cell().Background(bg).Padding(7).AlignRight().Text(amount).FontSize(9.5f);
        }

        private static void SigBox(RowDescriptor row, string label)
        {
            row.RelativeItem().Column(c =>
            {
                // An empty 45pt box whose bottom border serves as the signing line above the
                // caption.
                c.Item().Height(45).BorderBottom(1).BorderColor("#94A3B8");
                c.Item().Height(4);
                c.Item().AlignCenter().Text(label).FontSize(9).FontColor(TextSecHex);
            });
        }
    }
}
