/*
 * Builds a salary certificate PDF from an employee record, a layout template and a compensation
 * list, and writes it to the given path. Generate first picks out the allowances and totals them
 * with the basic salary. It then describes the page top to bottom through QuestPDF's fluent
 * containers, and nothing is rendered until the final GeneratePdf call. ApplyHAlign, EmpCell and
 * SalRow are small layout helpers called from inside that description, and the four colour
 * constants are the only state they share. The licence must be set before the document is created.
 */
using System;
using System.IO;
using System.Linq;
using PayrollApp.Models;
using QuestPDF.Fluent;
using QuestPDF.Helpers;
using QuestPDF.Infrastructure;
using Colors = QuestPDF.Helpers.Colors;

namespace PayrollApp.Reports
{
    /// <summary>
    /// Renders the salary certificate as a single A4 PDF page layout; every text, size and
    /// alignment the template leaves blank or non-positive falls back to a fixed default, so a
    /// half-filled template still produces a complete document.
    /// </summary>
    public static class SalaryCertificateGenerator
    {
        /// <summary>
        /// PrimaryHex colours the header rule, title, headings, table header background and total
        /// row text.
        /// </summary>
        private const string PrimaryHex = "#1E3A5F";
        /// <summary>
        /// BorderHex is used for the details box border and the footer rule.
        /// </summary>
        private const string BorderHex = "#D1D9E6";
        /// <summary>
        /// TextSecHex is for secondary text: the date line, cell labels, the signatory title and
        /// the footer.
        /// </summary>
        private const string TextSecHex = "#64748B";
        /// <summary>
        /// BgLightHex fills the details box, the shaded salary rows and the total row.
        /// </summary>
        private const string BgLightHex = "#F0F5FF";

        /// <summary>
        /// Writes the PDF to filePath and returns nothing. employee, tmpl and compensations are all
        /// dereferenced directly, so none of them may be null. companyName is only read when the
        /// template has no footer text.
        /// </summary>
        public static void Generate(
            string                                  filePath,
            Employee                                employee,
            SalaryCertificateTemplate               tmpl,
            System.Collections.Generic.List<EmployeeCompensation> compensations,
            string                                  companyName)
        {
            // The licence has to be set before the document is built, or QuestPDF refuses to
            // generate it.
            QuestPDF.Settings.License = LicenseType.Community;

            // ToList materialises the filter once, because the list is read twice: by Sum for the
            // total and by the loop that draws the table rows. Rows keep the order of the
            // compensations list.
            var allowances = compensations
                .Where(c => c.Type == CompensationType.Allowance)
                .ToList();

            // The total is the basic salary plus allowances only; compensation entries of any
            // other type are dropped by the filter above and never reach the table or the total.
            // With a basic of 5,000.00 and allowances of 1,200.00 and 300.00 the total shows
            // 6,500.00.
            decimal totalPkg = employee.MonthlySalary
                             + allowances.Sum(a => a.Amount);

            // Document.Create only records the layout callbacks. The chained GeneratePdf at the
            // end runs them and writes the file, overwriting whatever is at filePath.
            Document.Create(container =>
            {
                container.Page(page =>
                {
                    page.Size(PageSizes.A4);
                    // The margin is in points and applies to all four sides, so content and footer
                    // share the area inside it.
                    page.Margin(50);
                    // Every text that sets no size or font of its own inherits 10 pt Arial, for
                    // example the intro, table heading and conclusion sizes when their template
                    // sizes are given.
                    page.DefaultTextStyle(x =>
                        x.FontSize(10).FontFamily("Arial"));

                    // Column stacks items vertically in the order they are added, so the sequence
                    // of col.Item() calls below is the order on the page. The Height-only items
                    // are blank spacers.
                    page.Content()
                        .Column(col =>
                        {
                            // --- Logo ---
                            if (!string.IsNullOrWhiteSpace(tmpl.LogoPath)
                                && File.Exists(tmpl.LogoPath))
                            {
                                // MaxHeight limits the logo to 70 points high, so a large image is
                                // scaled down rather than pushing the rest of the page down. A
                                // missing file is skipped by the check above instead of failing
                                // generation.
                                col.Item()
                                    .AlignCenter()
                                    .MaxHeight(70)
                                    .Image(tmpl.LogoPath);
                                // The spacer is inside the logo branch, so without a logo the
                                // header rule sits at the very top of the content.
                                col.Item().Height(10);
                            }

                            // --- Header line ---
                            col.Item()
                                .LineHorizontal(2)
                                .LineColor(PrimaryHex);

                            col.Item().Height(16);

                            // --- Title (aligned per tmpl.TitleAlignment) ---
                            col.Item()
                                .Element(e => ApplyHAlign(
                                    e, tmpl.TitleAlignment))
                                .Text(string.IsNullOrWhiteSpace(tmpl.TitleText)
                                    ? "SALARY CERTIFICATE" : tmpl.TitleText)
                                .FontSize(tmpl.TitleFontSize > 0
                                    ? (float)tmpl.TitleFontSize : 14)
                                .Weight(tmpl.TitleBold ? FontWeight.Bold : FontWeight.Normal)
                                .FontColor(PrimaryHex);

                            // The date line comes next. Unlike the title, DateLabel has no
                            // fallback, so it is printed exactly as given, followed by today's
                            // local date as day, full month name and four-digit year. The month
                            // name uses the current culture.
                            col.Item().Height(6);

                            // --- Date line (aligned per tmpl.DateAlignment) ---
                            col.Item()
                                .Element(e => ApplyHAlign(
                                    e, tmpl.DateAlignment))
                                .Text($"{tmpl.DateLabel} {DateTime.Today:dd MMMM yyyy}")
                                .FontSize(9)
                                .Italic()
                                .FontColor(TextSecHex);

                            col.Item().Height(18);

                            // --- Employee Details Box ---
                            col.Item()
                                .Background(BgLightHex)
                                .Border(0.5f)
                                .BorderColor(BorderHex)
                                .Padding(12)
                                .Column(box =>
                                {
                                    // The box's own heading is fixed text; the template cannot
                                    // change it.
                                    box.Item()
                                        .Text("Employee Details")
                                        .FontSize(10)
                                        .Bold()
                                        .FontColor(PrimaryHex);

                                    box.Item().Height(8);

                                    // The first row holds four equal cells: name, code, ID and
                                    // nationality.
                                    box.Item().Row(row =>
                                    {
                                        // The ?? fallback only replaces null, so an empty or
                                        // whitespace FullName prints a blank value. National ID
                                        // and Nationality below use IsNullOrWhiteSpace and show
                                        // the dash for blank text too.
                                        EmpCell(row, "Full Name",
                                            employee.FullName ?? "—");
                                        EmpCell(row, "Employee Code",
                                            employee.EmployeeCode ?? "—");
                                        EmpCell(row, "National ID",
                                            string.IsNullOrWhiteSpace(employee.NationalId)
                                                ? "—" : employee.NationalId);
                                        EmpCell(row, "Nationality",
                                            string.IsNullOrWhiteSpace(employee.Nationality)
                                                ? "—" : employee.Nationality);
                                    });

                                    box.Item().Height(6);

                                    box.Item().Row(row =>
                                    {
                                        // Position and Department follow the same null-only rule
                                        // as Full Name.
                                        EmpCell(row, "Position",
                                            employee.Position ?? "—");
                                        EmpCell(row, "Department",
                                            employee.Department ?? "—");
                                        // The "—" fallback here never applies, because the
                                        // formatted date string is never null.
                                        EmpCell(row, "Hiring Date",
                                            employee.HireDate.ToString(
                                                "dd MMM yyyy") ?? "—");
                                        // An empty fourth cell keeps the second row at four equal
                                        // columns, so Position, Department and Hiring Date line up
                                        // under the first three cells of the row above.
                                        EmpCell(row, "", "");
                                    });
                                });

                            col.Item().Height(16);

                            // --- Intro text ---
                            if (!string.IsNullOrWhiteSpace(tmpl.IntroText))
                            {
                                // The intro is drawn only when it has text, with its alignment
                                // read from IntroAlignment and a 10 pt size when IntroFontSize is
                                // zero or negative.
                                col.Item()
                                    .Element(e => ApplyHAlign(
                                        e, tmpl.IntroAlignment))
                                    .Text(tmpl.IntroText)
                                    .FontSize(tmpl.IntroFontSize > 0
                                        ? (float)tmpl.IntroFontSize : 10)
                                    .Weight(tmpl.IntroBold ? FontWeight.Bold : FontWeight.Normal);

                                // The spacer sits inside the branch, so an omitted intro leaves no
                                // extra gap before the table.
                                col.Item().Height(14);
                            }

                            // --- Table heading ---
                            if (!string.IsNullOrWhiteSpace(tmpl.TableHeading))
                            {
                                // The table heading takes no alignment setting from the template,
                                // unlike the title, intro and conclusion. Its size falls back to
                                // 11 pt.
                                col.Item()
                                    .Text(tmpl.TableHeading)
                                    .FontSize(tmpl.TableHeadingSize > 0
                                        ? (float)tmpl.TableHeadingSize : 11)
                                    .Weight(tmpl.TableHeadingBold ? FontWeight.Bold : FontWeight.Normal)
                                    .FontColor(PrimaryHex);

                                col.Item().Height(6);
                            }

                            // --- Salary table ---
                            col.Item().Table(table =>
                            {
                                // The relative widths 3 and 2 give the component column 60% and
                                // the amount column 40% of the table width.
                                table.ColumnsDefinition(cols =>
                                {
                                    cols.RelativeColumn(3);
                                    cols.RelativeColumn(2);
                                });

                                // The header cells are added label first, then amount, matching
                                // the two column definitions left to right.
                                table.Header(h =>
                                {
                                    h.Cell()
                                        .Background(PrimaryHex)
                                        .Padding(7)
                                        .Text("Component")
                                        .FontSize(9)
                                        .Bold()
                                        .FontColor(Colors.White);
                                    h.Cell()
                                        .Background(PrimaryHex)
                                        .Padding(7)
                                        .AlignRight()
                                        .Text("Amount")
                                        .FontSize(9)
                                        .Bold()
                                        .FontColor(Colors.White);
                                });

                                // Basic salary
                                SalRow(table, "Basic Salary",
                                    $"{employee.MonthlySalary:N2}", false);

                                // Allowances
                                bool alt = true;
                                // Shading alternates starting from the basic salary row, which is
                                // unshaded. With two allowances, the basic row is white, the first
                                // allowance is shaded and the second is white again.
                                foreach (var a in allowances)
                                {
                                    // Amounts use N2, which gives two decimals and the current
                                    // culture's group separator, so 1200 prints as 1,200.00 under
                                    // an English culture.
                                    SalRow(table, a.CategoryLabel,
                                        $"{a.Amount:N2}", alt);
                                    alt = !alt;
                                }

                                // Total row
                                table.Cell()
                                    .ColumnSpan(2)
                                    .LineHorizontal(1)
                                    .LineColor(PrimaryHex);

                                // The total cells must be added in this order, label then amount,
                                // because table cells fill the two columns left to right.
                                table.Cell()
                                    .Background(BgLightHex)
                                    .Padding(7)
                                    .Text("TOTAL MONTHLY PACKAGE")
                                    .FontSize(10)
                                    .Bold()
                                    .FontColor(PrimaryHex);
                                // The amount cell repeats the label cell's background and padding
                                // so the total row reads as one band, right-aligned like the
                                // amounts above.
                                table.Cell()
                                    .Background(BgLightHex)
                                    .Padding(7)
                                    .AlignRight()
                                    .Text($"{totalPkg:N2}")
                                    .FontSize(10)
                                    .Bold()
                                    .FontColor(PrimaryHex);
                            });

                            // This spacer is always added, even when there is no conclusion, so
                            // the signature never touches the table.
                            col.Item().Height(18);

                            // --- Conclusion ---
                            if (!string.IsNullOrWhiteSpace(tmpl.ConclusionText))
                            {
                                // The conclusion follows the same pattern as the intro: it is
                                // skipped when blank, its alignment comes from the template and
                                // its size falls back to 10 pt.
                                col.Item()
                                    .Element(e => ApplyHAlign(
                                        e, tmpl.ConclusionAlignment))
                                    .Text(tmpl.ConclusionText)
                                    .FontSize(tmpl.ConclusionFontSize > 0
                                        ? (float)tmpl.ConclusionFontSize : 10)
                                    .Weight(tmpl.ConclusionBold ? FontWeight.Bold : FontWeight.Normal);

                                // The larger gap after the conclusion leaves room above the
                                // signature line; it only appears when there is conclusion text.
                                col.Item().Height(30);
                            }

                            // --- Signatory ---
                            col.Item().Row(row =>
                            {
                                // The signatory column stacks the signature line, a small gap, the
                                // name and then the title.
                                row.RelativeItem(2).Column(sig =>
                                {
                                    // The fixed-height box with a bottom border draws the blank
                                    // line for a handwritten signature.
                                    sig.Item()
                                        .Height(45)
                                        .BorderBottom(1)
                                        .BorderColor("#94A3B8");
                                    sig.Item().Height(4);
                                    // A blank SignatoryName or SignatoryTitle is replaced by the
                                    // fixed defaults, so this block always prints two lines under
                                    // the signature line.
                                    sig.Item()
                                        .Text(string.IsNullOrWhiteSpace(tmpl.SignatoryName)
                                              ? "HR Manager" : tmpl.SignatoryName)
                                        .FontSize(10)
                                        .Bold();
                                    sig.Item()
                                        .Text(string.IsNullOrWhiteSpace(tmpl.SignatoryTitle)
                                              ? "Human Resources" : tmpl.SignatoryTitle)
                                        .FontSize(9)
                                        .FontColor(TextSecHex);
                                });
                                // The empty item takes the remaining three fifths of the row,
                                // keeping the signatory block in the left two fifths.
                                row.RelativeItem(3);
                            });
                        });

                    // --- Footer ---
                    page.Footer().Column(col =>
                    {
                        // Footer content is drawn at the bottom of every page, below the content
                        // area, starting with a thin rule.
                        col.Item()
                            .LineHorizontal(0.5f)
                            .LineColor(BorderHex);
                        col.Item().Height(5);
                        // When FooterText is blank, the alignment is forced to centre and
                        // FooterAlignment is ignored. The generated text then combines companyName
                        // with the current local date. A custom FooterText uses the template's
                        // alignment, and the size falls back to 8 pt in both cases.
                        col.Item()
                            .Element(e => ApplyHAlign(e,
                                string.IsNullOrWhiteSpace(tmpl.FooterText)
                                    ? "Center" : tmpl.FooterAlignment))
                            .Text(string.IsNullOrWhiteSpace(tmpl.FooterText)
                                ? $"{companyName}  ·  Generated {DateTime.Now:dd MMM yyyy}"
                                : tmpl.FooterText)
                            .FontSize(tmpl.FooterFontSize > 0
                                ? (float)tmpl.FooterFontSize : 8)
                            .FontColor(TextSecHex)
                            .Italic();
                    });
                });
            }).GeneratePdf(filePath);
        }

        // ---- Alignment helper for plain text elements ----
        private static QuestPDF.Infrastructure.IContainer ApplyHAlign(
            QuestPDF.Infrastructure.IContainer c,
            string alignment)
        {
            // Matching ignores case, and a null, unknown or misspelled alignment falls through to
            // left, so a bad template value never stops generation.
            return alignment?.ToLower() switch
            {
                "center" => c.AlignCenter(),
                "right"  => c.AlignRight(),
                _        => c.AlignLeft()
            };
        }

        // ---- Employee info cell ----
        private static void EmpCell(
            RowDescriptor row, string label, string value)
        {
            // Each call adds one equal-width column, so the cells in a row share its width evenly.
            row.RelativeItem().Column(c =>
            {
                // The label sits in small secondary-colour text above the bold value, with a
                // 2-point gap between them.
                c.Item().Text(label).FontSize(8).FontColor(TextSecHex);
                c.Item().Height(2);
                // When an empty label and value are passed, empty texts are still added and the
                // cell keeps its share of the row width.
                c.Item().Text(value).FontSize(9.5f).Bold();
            });
        }

        // ---- Salary table row ----
        private static void SalRow(
            TableDescriptor table,
            string label, string amount, bool isEven)
        {
            // The label and amount cells share this background so each row is shaded as one band.
            string bg = isEven ? BgLightHex : "#FFFFFF";

            // The label cell is added before the amount cell because cells fill the two columns
            // left to right, so each SalRow call completes exactly one table row.
            table.Cell()
                .Background(bg)
                .Padding(7)
                .Text(label)
                .FontSize(9.5f);

            // Right alignment keeps the decimal points of the formatted amounts lined up down the
            // column.
            table.Cell()
                .Background(bg)
                .Padding(7)
                .AlignRight()
                .Text(amount)
                .FontSize(9.5f);
        }
    }
}
