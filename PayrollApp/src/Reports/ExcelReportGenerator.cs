/*
 * Writes a DataTable to an Excel workbook with one report sheet: four title rows, a header row at
 * row 6, one sheet row per table row from row 7, and an optional totals row.
 * PdfReportGenerator.ConvertToReportRows supplies the headers, the record count and the per-column
 * totals. Cell values are read straight from the DataTable by column index, so table column c
 * lines up with header c.
 */
using System;
using System.Data;
using ClosedXML.Excel;

namespace PayrollApp.Reports
{
    /// <summary>
    /// The Excel twin of PdfReportGenerator.ExportDataTable: the same heading, rows and totals,
    /// with numbers kept as numbers so the sheet can be recalculated.
    /// </summary>
    public static class ExcelReportGenerator
    {
        public static void ExportDataTable(DataTable dataTable,
                                           string reportTitle,
                                           string filePath,
                                           DateTime from, DateTime to,
                                           string companyName)
        {
            // Null input, or a table with no columns, is refused before a workbook is created, so
            // no file is written.
            if (dataTable == null || dataTable.Columns.Count == 0)
                throw new InvalidOperationException("No data to export.");

            // The PDF's conversion decides which columns are numeric and what they total.
            var report   = PdfReportGenerator.ConvertToReportRows(dataTable);
            // Only as many table columns as there are headers are written; any extra table columns
            // to the right are left out.
            int colCount = report.Headers.Count;

            // The workbook is disposed when the method returns, which is after SaveAs has written
            // the file.
            using var wb = new XLWorkbook();
            var ws = wb.Worksheets.Add("Report");

            // ── Title rows ─────────────────────────────────────────────────
            ws.Cell(1, 1).Value = companyName ?? "";
            ws.Cell(1, 1).Style.Font.Bold     = true;
            ws.Cell(1, 1).Style.Font.FontSize = 14;

            ws.Cell(2, 1).Value = reportTitle;
            ws.Cell(2, 1).Style.Font.Bold = true;

            ws.Cell(3, 1).Value = $"Period: {from:dd MMM yyyy}  –  {to:dd MMM yyyy}";
            ws.Cell(3, 1).Style.Font.Italic = true;

            ws.Cell(4, 1).Value = $"Generated: {DateTime.Now:dd MMM yyyy  HH:mm}  ·  {report.Rows.Count} record(s)";
            ws.Cell(4, 1).Style.Font.FontColor = XLColor.Gray;

            // ── Header row ─────────────────────────────────────────────────
            int h = 6;
            // Row 5 is left empty as a gap between the title block and this header row.
            for (int c = 0; c < colCount; c++)
            {
                var cell = ws.Cell(h, c + 1);
                cell.Value = report.Headers[c];
                cell.Style.Font.Bold      = true;
                cell.Style.Font.FontColor = XLColor.White;
                cell.Style.Fill.BackgroundColor = XLColor.FromArgb(30, 58, 95);
                cell.Style.Alignment.Horizontal = XLAlignmentHorizontalValues.Center;
            }

            // ── Data rows ──────────────────────────────────────────────────
            int row = h + 1;
            foreach (DataRow dr in dataTable.Rows)
            {
                for (int c = 0; c < colCount; c++)
                {
                    object raw = dr[c];
                    // Null and DBNull values leave the cell empty instead of writing placeholder
                    // text.
                    if (raw == DBNull.Value || raw == null) continue;
                    var cell = ws.Cell(row, c + 1);
                    cell.Value = XLCellValue.FromObject(raw);
                    // Dates get a date format. Columns that carry a total get a number format: no
                    // decimals for int and long values, two decimals for any other numeric type.
                    if (raw is DateTime)
                        cell.Style.DateFormat.Format = "yyyy-MM-dd";
                    else if (report.Totals?[c] != null)
                        cell.Style.NumberFormat.Format = raw is int || raw is long ? "#,##0" : "#,##0.00";
                }
                // Shading follows the sheet row number, not the record index. Data starts at row
                // 7, so the 2nd, 4th and later even-numbered records (rows 8, 10, …) are banded.
                if (row % 2 == 0)
                    ws.Range(row, 1, row, colCount).Style.Fill.BackgroundColor
                        = XLColor.FromArgb(240, 245, 255);
                row++;
            }

            // ── Totals row ─────────────────────────────────────────────────
            if (report.HasTotals)
            {
                for (int c = 0; c < colCount; c++)
                {
                    var cell = ws.Cell(row, c + 1);
                    if (report.Totals[c] != null)
                    {
                        // Totals arrive as strings and are parsed back to decimals so the cell
                        // stays numeric. A column without a total stays blank, except column 0,
                        // which gets the TOTAL label.
                        cell.Value = decimal.Parse(report.Totals[c]);
                        cell.Style.NumberFormat.Format = "#,##0.00";
                    }
                    else if (c == 0)
                        cell.Value = "TOTAL";
                }
                var totals = ws.Range(row, 1, row, colCount).Style;
                totals.Font.Bold      = true;
                totals.Font.FontColor = XLColor.White;
                totals.Fill.BackgroundColor = XLColor.FromArgb(30, 58, 95);
            }

            // Widths are fitted only after every row is written, so the title, data and totals
            // rows are all measured.
            ws.Columns().AdjustToContents();
            wb.SaveAs(filePath);
        }
    }
}
