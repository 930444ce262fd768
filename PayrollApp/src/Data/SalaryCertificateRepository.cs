/*
 * Keeps a single certificate layout template in the salary_certificate_template table and converts
 * it to and from SalaryCertificateTemplate objects. Load reads the first row through Map. If the
 * table is empty, Load builds a default template, writes it with Save and returns it, so callers
 * always get an object back. Save is an upsert fixed to id 1: the first call inserts the row and
 * later calls overwrite it in place. Null text is stored as an empty string and null alignments as
 * the same defaults Map falls back to, while bold flags go in as 1 or 0 and come back through
 * Convert.ToBoolean.
 */
using System;
using MySql.Data.MySqlClient;
using PayrollApp.Models;

namespace PayrollApp.Data
{
    public class SalaryCertificateRepository
    {
        // ── Load (creates blank row if missing) ───────────────────────────────

        public SalaryCertificateTemplate Load()
        {
            // Each call opens its own connection from DatabaseManager and disposes it at the end
            // of its using scope, so Load and Save share no connection or transaction.
            using (var conn = DatabaseManager.GetConnection())
            using (var cmd  = new MySqlCommand("SELECT * FROM salary_certificate_template LIMIT 1;", conn))
            using (var r    = cmd.ExecuteReader())
            {
                // Returning from inside the using block still disposes the reader, command and
                // connection. When Read is false the block closes first, so the Save below runs on
                // a fresh connection rather than one with a reader still open.
                if (r.Read()) return Map(r);
            }

            // No row yet — insert default and return it
            var defaults = new SalaryCertificateTemplate();
            // The default object is written so that the next Load finds a row. Save does not copy
            // the database id onto this instance, so the returned object keeps the Id it was
            // constructed with.
            Save(defaults);
            return defaults;
        }

        // ── Save ──────────────────────────────────────────────────────────────

        public void Save(SalaryCertificateTemplate t)
        {
            using var conn = DatabaseManager.GetConnection();
            // The id column is bound to the literal 1 and t.Id is never used. On a table keyed by
            // id, the ON DUPLICATE KEY UPDATE branch therefore turns every call after the first
            // into an overwrite of that one row.
            using var cmd  = new MySqlCommand(@"
                INSERT INTO salary_certificate_template
                    (id, logo_path,
                     title_text, title_bold, title_font_size, title_alignment,
                     date_label, date_alignment,
                     intro_text, intro_bold, intro_font_size, intro_alignment,
                     table_heading, table_heading_bold, table_heading_size,
                     conclusion_text, conclusion_bold, conclusion_font_size, conclusion_alignment,
                     signatory_name, signatory_title,
                     footer_text, footer_alignment, footer_font_size)
                VALUES
                    (1, @logoPath,
                     @titleText, @titleBold, @titleSize, @titleAlign,
                     @dateLabel, @dateAlign,
                     @introText, @introBold, @introSize, @introAlign,
                     @tableHead, @tableHeadBold, @tableHeadSize,
                     @concText, @concBold, @concSize, @concAlign,
                     @sigName, @sigTitle,
                     @footerText, @footerAlign, @footerSize)
                ON DUPLICATE KEY UPDATE
                    logo_path            = @logoPath,
                    title_text           = @titleText,
                    title_bold           = @titleBold,
                    title_font_size      = @titleSize,
                    title_alignment      = @titleAlign,
                    date_label           = @dateLabel,
                    date_alignment       = @dateAlign,
                    intro_text           = @introText,
                    intro_bold           = @introBold,
                    intro_font_size      = @introSize,
                    intro_alignment      = @introAlign,
                    table_heading        = @tableHead,
                    table_heading_bold   = @tableHeadBold,
                    table_heading_size   = @tableHeadSize,
                    conclusion_text      = @concText,
                    conclusion_bold      = @concBold,
                    conclusion_font_size = @concSize,
                    conclusion_alignment = @concAlign,
                    signatory_name       = @sigName,
                    signatory_title      = @sigTitle,
                    footer_text          = @footerText,
                    footer_alignment     = @footerAlign,
                    footer_font_size     = @footerSize;", conn);

            // Null strings become "" here so no text parameter is null; for example, a template
            // with a null LogoPath is stored with an empty logo_path.
            cmd.Parameters.AddWithValue("@logoPath",    t.LogoPath         ?? "");
            cmd.Parameters.AddWithValue("@titleText",   t.TitleText        ?? "");
            // Booleans are written as the integers 1 or 0. Map reads them back with
            // Convert.ToBoolean, where any nonzero value gives true.
            cmd.Parameters.AddWithValue("@titleBold",   t.TitleBold        ? 1 : 0);
            // Font sizes are passed through unchanged, with no range check on this side.
            cmd.Parameters.AddWithValue("@titleSize",   t.TitleFontSize);
            // These alignment fallbacks (Center for title and footer, Right for date, Left for
            // intro and conclusion) match the ones in Map, so a null alignment saves and reloads
            // as the same value.
            cmd.Parameters.AddWithValue("@titleAlign",  t.TitleAlignment   ?? "Center");
            cmd.Parameters.AddWithValue("@dateLabel",   t.DateLabel        ?? "");
            cmd.Parameters.AddWithValue("@dateAlign",   t.DateAlignment    ?? "Right");
            cmd.Parameters.AddWithValue("@introText",   t.IntroText        ?? "");
            cmd.Parameters.AddWithValue("@introBold",   t.IntroBold        ? 1 : 0);
            cmd.Parameters.AddWithValue("@introSize",   t.IntroFontSize);
            cmd.Parameters.AddWithValue("@introAlign",  t.IntroAlignment   ?? "Left");
            cmd.Parameters.AddWithValue("@tableHead",   t.TableHeading     ?? "");
            cmd.Parameters.AddWithValue("@tableHeadBold", t.TableHeadingBold ? 1 : 0);
            cmd.Parameters.AddWithValue("@tableHeadSize", t.TableHeadingSize);
            cmd.Parameters.AddWithValue("@concText",    t.ConclusionText   ?? "");
            cmd.Parameters.AddWithValue("@concBold",    t.ConclusionBold   ? 1 : 0);
            cmd.Parameters.AddWithValue("@concSize",    t.ConclusionFontSize);
            cmd.Parameters.AddWithValue("@concAlign",   t.ConclusionAlignment ?? "Left");
            cmd.Parameters.AddWithValue("@sigName",     t.SignatoryName    ?? "");
            cmd.Parameters.AddWithValue("@sigTitle",    t.SignatoryTitle   ?? "");
            cmd.Parameters.AddWithValue("@footerText",  t.FooterText       ?? "");
            cmd.Parameters.AddWithValue("@footerAlign", t.FooterAlignment  ?? "Center");
            cmd.Parameters.AddWithValue("@footerSize",  t.FooterFontSize);

            // The affected-row count is discarded. MySQL reports 1 when the row is inserted and 2
            // when an existing row is changed by the update branch.
            cmd.ExecuteNonQuery();
        }

        // ── Map ───────────────────────────────────────────────────────────────

        private static SalaryCertificateTemplate Map(MySqlDataReader r) => new()
        {
            Id                   = Convert.ToInt32(r["id"]),
            LogoPath             = r["logo_path"]?.ToString()            ?? "",
            TitleText            = r["title_text"]?.ToString()           ?? "",
            TitleBold            = Convert.ToBoolean(r["title_bold"]),
            TitleFontSize        = Convert.ToInt32(r["title_font_size"]),
            TitleAlignment       = r["title_alignment"]?.ToString()      ?? "Center",
            DateLabel            = r["date_label"]?.ToString()           ?? "",
            DateAlignment        = r["date_alignment"]?.ToString()       ?? "Right",
            IntroText            = r["intro_text"]?.ToString()           ?? "",
            IntroBold            = Convert.ToBoolean(r["intro_bold"]),
            IntroFontSize        = Convert.ToInt32(r["intro_font_size"]),
            IntroAlignment       = r["intro_alignment"]?.ToString()      ?? "Left",
            TableHeading         = r["table_heading"]?.ToString()        ?? "",
            TableHeadingBold     = Convert.ToBoolean(r["table_heading_bold"]),
            TableHeadingSize     = Convert.ToInt32(r["table_heading_size"]),
            ConclusionText       = r["conclusion_text"]?.ToString()      ?? "",
            ConclusionBold       = Convert.ToBoolean(r["conclusion_bold"]),
            ConclusionFontSize   = Convert.ToInt32(r["conclusion_font_size"]),
            ConclusionAlignment  = r["conclusion_alignment"]?.ToString() ?? "Left",
            SignatoryName        = r["signatory_name"]?.ToString()       ?? "",
            SignatoryTitle       = r["signatory_title"]?.ToString()      ?? "",
            FooterText           = r["footer_text"]?.ToString()          ?? "",
            FooterAlignment      = r["footer_alignment"]?.ToString()     ?? "Center",
            FooterFontSize       = Convert.ToInt32(r["footer_font_size"])
        };
    }
}
