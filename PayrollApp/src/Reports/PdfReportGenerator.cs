/*
 * Turns a DataTable into a printable PDF report. ConvertToReportRows first flattens the table into
 * display strings, marks each column as numeric or not and sums the numeric columns.
 * ExportDataTable then lays out a page with a company/title header, a date-range block, a striped
 * table with an optional totals row, and a footer showing page numbers. The QuestPDF license is
 * set on every export, before the document is built. ExportedReport and ExportRow are the plain
 * containers passed between these two steps.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using QuestPDF.Fluent;
using QuestPDF.Helpers;
using QuestPDF.Infrastructure;

namespace PayrollApp.Reports
{
    /// <summary>
    /// Static helper with no shared mutable state; only colour constants are shared by the layout
    /// code.
    /// </summary>
    public static class PdfReportGenerator
    {
        private const string PrimaryHex  = "#1E3A5F";
        private const string BgLightHex  = "#F0F5FF";
        private const string TextSecHex  = "#64748B";

        /// <summary>
        /// Throws InvalidOperationException for a null table or one with no columns; a table with
        /// columns but no rows still produces a header, and a totals row of zeros if any column is
        /// numeric.
        /// </summary>
        public static void ExportDataTable(DataTable dataTable,
                                           string reportTitle,
                                           string filePath,
                                           DateTime from, DateTime to,
                                           string companyName)
        {
            QuestPDF.Settings.License = LicenseType.Professional;
            if (dataTable == null || dataTable.Columns.Count == 0)
                throw new InvalidOperationException("No data to export.");

            var report = ConvertToReportRows(dataTable);
            int colCount  = report.Headers.Count;
            // More than eight columns switches to landscape A4, so 9 columns are landscape and 8
            // stay portrait.
            bool landscape = colCount > 8;

            Document.Create(container =>
            {
                container.Page(page =>
                {
                    page.Size(landscape ? PageSizes.A4.Landscape() : PageSizes.A4);
                    page.Margin(28);
                    page.DefaultTextStyle(x => x.FontFamily("Arial").FontSize(8.5f));

                    page.Content().Column(col =>
                    {
                        col.Item().Row(hdr =>
                        {
                            hdr.RelativeItem().Column(c =>
                            {
                                // A null company name prints blank here, while the footer
                                // concatenation below shows it as an empty string too.
                                c.Item().Text(companyName ?? "")
                                        .Bold().FontSize(15).FontColor(PrimaryHex);
                                c.Item().Height(2);
                                c.Item().Text(reportTitle)
                                        .FontSize(10).FontColor(TextSecHex);
                            });
                            hdr.ConstantItem(170).AlignRight().Column(c =>
                            {
                                // The dates are formatted with the current culture's month names.
                                c.Item().Text($"{from:dd MMM yyyy}  –  {to:dd MMM yyyy}")
                                        .FontSize(8.5f).FontColor(TextSecHex);
                                c.Item().Height(2);
                                c.Item().Text($"Generated: {DateTime.Now:dd MMM yyyy  HH:mm}")
                                        .Italic().FontSize(8).FontColor(TextSecHex);
                                c.Item().Height(2);
                                c.Item().Text($"{report.Rows.Count} record(s)")
                                        .Italic().FontSize(8).FontColor(TextSecHex);
                            });
                        });

                        col.Item().Height(6);
                        col.Item().LineHorizontal(2).LineColor(PrimaryHex);
                        col.Item().Height(8);

                        col.Item().Table(tbl =>
                        {
                            tbl.ColumnsDefinition(cols =>
                            {
                                // Every column gets equal relative width regardless of content
                                // length.
                                for (int i = 0; i < colCount; i++)
                                    cols.RelativeColumn(1);
                            });

                            tbl.Header(h =>
                            {
                                foreach (string hdr in report.Headers)
                                    h.Cell()
                                     .Background(PrimaryHex)
                                     .Padding(5)
                                     .Text(hdr)
                                     .FontColor(Colors.White)
                                     .Bold()
                                     .FontSize(8);
                            });

                            // Even-indexed rows (0, 2, 4…) get the light tint and odd rows are
                            // white, giving alternating stripes.
                            for (int r = 0; r < report.Rows.Count; r++)
                            {
                                string bg  = r % 2 == 0 ? BgLightHex : "#FFFFFF";
                                var    row = report.Rows[r];
                                for (int c = 0; c < colCount; c++)
                                {
                                    var cell = tbl.Cell()
                                                  .Background(bg)
                                                  .Padding(4);
                                    // Values normally holds one entry per column, so this guard
                                    // only matters for rows whose lists are shorter than the
                                    // header list.
                                    string val = c < row.Values.Count
                                                 ? row.Values[c] : "";
                                    // Numeric columns are right-aligned even when a cell is blank
                                    // because the source value was null.
                                    if (row.IsNumeric[c])
                                        cell.AlignRight().Text(val).FontSize(8.5f);
                                    else
                                        cell.Text(val).FontSize(8.5f);
                                }
                            }

                            // The totals row emits exactly colCount cells, so the table grid stays
                            // aligned.
                            if (report.HasTotals)
                            {
                                for (int p = 0; p < colCount; p++)
                                {
                                    var cell = tbl.Cell()
                                                  .Background(PrimaryHex)
                                                  .Padding(5);
                                    string tot = report.Totals[p];
                                    // Numeric columns show their sum; the "TOTAL" label appears
                                    // only when the first column is non-numeric, so a numeric
                                    // first column shows its sum and no label.
                                    if (tot != null)
                                        cell.AlignRight()
                                            .Text(tot)
                                            .Bold()
                                            .FontColor(Colors.White)
                                            .FontSize(8.5f);
                                    else if (p == 0)
                                        cell.Text("TOTAL")
                                            .Bold()
                                            .FontColor(Colors.White)
                                            .FontSize(8.5f);
                                    else
                                        cell.Text("");
                                }
                            }
                        });
                    });

                    page.Footer().Row(row =>
                    {
                        row.RelativeItem()
                            .Text(companyName + "  ·  " + reportTitle)
                            .Italic().FontSize(7.5f).FontColor(TextSecHex);

                        row.ConstantItem(70).AlignRight().Text(txt =>
                        {
                            txt.Span("Page ")
                               .FontSize(7.5f).FontColor(TextSecHex);
                            txt.CurrentPageNumber()
                               .FontSize(7.5f).FontColor(TextSecHex);
                            txt.Span(" of ")
                               .FontSize(7.5f).FontColor(TextSecHex);
                            txt.TotalPages()
                               .FontSize(7.5f).FontColor(TextSecHex);
                        });
                    });
                });
            }).GeneratePdf(filePath);
        }

        /// <summary>
        /// Returns an empty report for a null table; otherwise produces one ExportRow per DataRow
        /// plus totals when at least one column is numeric.
        /// </summary>
        public static ExportedReport ConvertToReportRows(DataTable dataTable)
        {
            if (dataTable == null) return new ExportedReport();

            int cols = dataTable.Columns.Count;

            bool[] isDec  = new bool[cols];
            bool[] isDbl  = new bool[cols];
            bool[] isInt  = new bool[cols];
            bool[] numCol = new bool[cols];
            bool hasNum = false;

            // Only decimal, double, float, int and long count as numeric; other types such as
            // short or byte fall through to plain text and are not totalled.
            for (int c = 0; c < cols; c++)
            {
                Type t      = dataTable.Columns[c].DataType;
                isDec[c]    = t == typeof(decimal);
                isDbl[c]    = t == typeof(double) || t == typeof(float);
                isInt[c]    = t == typeof(int)    || t == typeof(long);
                numCol[c]   = isDec[c] || isDbl[c] || isInt[c];
                if (numCol[c]) hasNum = true;
            }

            var headers = new List<string>(cols);
            for (int c = 0; c < cols; c++)
                headers.Add(dataTable.Columns[c].ColumnName);

            // All sums accumulate in decimal whatever the column type, so integer and floating
            // columns share one totalling path.
            decimal[] sums = new decimal[cols];
            var rows = new List<ExportRow>(dataTable.Rows.Count);

            foreach (DataRow dr in dataTable.Rows)
            {
                var vals  = new List<string>(cols);
                var nums  = new bool[cols];
                for (int c = 0; c < cols; c++)
                {
                    // The numeric flag is per column, copied into each row so the renderer can
                    // decide alignment cell by cell.
                    nums[c] = numCol[c];
                    object raw = dr[c];
                    // Null and DBNull cells become empty strings and add nothing to the sum.
                    if (raw == DBNull.Value || raw == null)
                    { vals.Add(""); continue; }
                    if (isDec[c])
                    { decimal v = Convert.ToDecimal(raw);
                      // Decimals display with two decimals and group separators, e.g. 1234.5
                      // becomes "1,234.50" in an English culture.
                      sums[c] += v; vals.Add(v.ToString("N2")); }
                    else if (isDbl[c])
                    { double v = Convert.ToDouble(raw);
                      // Casting a NaN or infinite double to decimal throws OverflowException,
                      // which aborts the whole conversion.
                      sums[c] += (decimal)v; vals.Add(v.ToString("N2")); }
                    else if (isInt[c])
                    { long v = Convert.ToInt64(raw);
                      // Integers display without decimals, e.g. 1234 becomes "1,234".
                      sums[c] += v; vals.Add(v.ToString("N0")); }
                    else
                    { vals.Add(raw.ToString()); }
                }
                rows.Add(new ExportRow { Values = vals, IsNumeric = nums });
            }

            // Totals stays null when no column is numeric, matching HasTotals being false.
            string[] totals = null;
            if (hasNum)
            {
                totals = new string[cols];
                for (int c = 0; c < cols; c++)
                    totals[c] = numCol[c] ? sums[c].ToString("N2") : null;
            }

            return new ExportedReport { Headers = headers, Rows = rows,
                                        Totals = totals, HasTotals = hasNum };
        }
    }

    /// <summary>
    /// Result of ConvertToReportRows; when HasTotals is true, Totals has one entry per header, with
    /// null for non-numeric columns.
    /// </summary>
    public class ExportedReport
    {
        public List<string> Headers { get; set; } = new List<string>();
        public List<ExportRow> Rows { get; set; } = new List<ExportRow>();
        public string[] Totals { get; set; }
        public bool HasTotals { get; set; }
    }

    /// <summary>
    /// Values and IsNumeric are parallel by column index; the renderer indexes IsNumeric for every
    /// header column.
    /// </summary>
    public class ExportRow
    {
        public List<string> Values { get; set; } = new List<string>();
        public bool[] IsNumeric { get; set; } = Array.Empty<bool>();
    }
}
