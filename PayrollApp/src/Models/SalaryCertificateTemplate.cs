/*
 * Layout and wording settings for a salary certificate, grouped by section: title, date, intro,
 * table heading, conclusion, signatory and footer. Each section holds text plus some mix of bold,
 * font size and alignment. Every property has a default, so a new instance is already a usable
 * template.
 */
namespace PayrollApp.Models
{
    public class SalaryCertificateTemplate
    {
        public int    Id              { get; set; } = 1;
        /// <summary>
        /// Logo path and footer text default to empty strings, not null.
        /// </summary>
        public string LogoPath        { get; set; } = "";

        // Title
        public string TitleText       { get; set; } = "SALARY CERTIFICATE";
        public bool   TitleBold       { get; set; } = true;
        public int    TitleFontSize   { get; set; } = 20;
        /// <summary>
        /// Alignments are plain strings such as Center, Right and Left; nothing here checks them
        /// against a fixed set.
        /// </summary>
        public string TitleAlignment  { get; set; } = "Center";

        // Date
        public string DateLabel       { get; set; } = "Date:";
        public string DateAlignment   { get; set; } = "Right";

        // Intro paragraph
        public string IntroText       { get; set; } = "To Whom It May Concern,\n\nThis is to certify that the below-mentioned employee is currently employed with our organisation and receives the following remuneration:";
        public bool   IntroBold       { get; set; } = false;
        public int    IntroFontSize   { get; set; } = 10;
        public string IntroAlignment  { get; set; } = "Left";

        // Table heading
        public string TableHeading    { get; set; } = "Salary Details";
        public bool   TableHeadingBold { get; set; } = true;
        public int    TableHeadingSize { get; set; } = 11;

        // Conclusion
        public string ConclusionText  { get; set; } = "This certificate is issued upon the request of the employee for whatever legal purposes it may serve.";
        public bool   ConclusionBold  { get; set; } = false;
        public int    ConclusionFontSize { get; set; } = 10;
        public string ConclusionAlignment { get; set; } = "Left";

        // Signatory
        public string SignatoryName   { get; set; } = "HR Manager";
        public string SignatoryTitle  { get; set; } = "Human Resources Department";

        // Footer
        public string FooterText      { get; set; } = "";
        public string FooterAlignment { get; set; } = "Center";
        public int    FooterFontSize  { get; set; } = 8;
    }
}
