// Stands in for QuestPDF (not served here): own code on PDFsharp 6.2.4. A small two-pass
// layout: every element measures its height for a width, then draws into a box; columns
// and tables split into pieces (items, rows) that the renderer spreads over the pages.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using PdfSharp.Drawing;
using PdfSharp.Fonts;
using PdfSharp.Pdf;
using QuestPDF.Fluent;
using QuestPDF.Infrastructure;

namespace QuestPDF.Layout
{
    // ── Drawing context ──────────────────────────────────────────────────
    internal sealed class Ctx
    {
        private static readonly Dictionary<string, XFont> Fonts = new Dictionary<string, XFont>();

        internal XGraphics G;
        internal TextStyle Style;
        internal int       Page  = 99;
        internal int       Total = 99;
        internal int       Align;

        internal static XFont Font(TextStyle s)
        {
            string key = $"{s.Family}|{s.Size}|{s.IsBold}|{s.IsItalic}";
            lock (Fonts)
            {
                if (Fonts.TryGetValue(key, out var f)) return f;
                var style = (s.IsBold == true ? XFontStyleEx.Bold : 0) | (s.IsItalic == true ? XFontStyleEx.Italic : 0);
                return Fonts[key] = new XFont(s.Family ?? "Arial", s.Size ?? 12, style,
                                              new XPdfFontOptions(PdfFontEncoding.Unicode));
            }
        }

        internal static XColor Color(string hex)
        {
            string h = (hex ?? "#000000").TrimStart('#');
            if (h.Length == 3) h = string.Concat(h.Select(ch => $"{ch}{ch}"));
            uint v = uint.Parse(h, NumberStyles.HexNumber, CultureInfo.InvariantCulture);
            return h.Length == 8 ? XColor.FromArgb((int)v) : XColor.FromArgb(255, (int)(v >> 16) & 255, (int)(v >> 8) & 255, (int)v & 255);
        }

        internal float Width(string text, XFont f) => (float)G.MeasureString(text, f).Width;
    }

    internal readonly record struct Piece(Element E, Element Head, bool IsHead);

    internal abstract class Element
    {
        internal abstract float Measure(Ctx c, float w);
        internal virtual  float Pref(Ctx c, float w, float h) => w;
        internal abstract void  Draw(Ctx c, float x, float y, float w, float h);
        internal virtual  List<Piece> Split(Ctx c, float w) => new List<Piece> { new Piece(this, null, false) };
    }

    // ── Slot: the container the fluent calls fill ────────────────────────
    internal sealed class Slot : Element, ITableCellContainer
    {
        internal Element Child;
        internal Element Owner;
        internal int     Span = 1;

        internal override float Measure(Ctx c, float w)                  => Child?.Measure(c, w) ?? 0;
        internal override float Pref(Ctx c, float w, float h)            => Child?.Pref(c, w, h) ?? 0;
        internal override void  Draw(Ctx c, float x, float y, float w, float h) => Child?.Draw(c, x, y, w, h);
        internal override List<Piece> Split(Ctx c, float w)              => Child?.Split(c, w) ?? base.Split(c, w);
    }

    internal abstract class Deco : Element
    {
        internal Slot Inner;
        protected Deco() { Inner = new Slot { Owner = this }; }

        internal override float Measure(Ctx c, float w)       => Inner.Measure(c, w);
        internal override float Pref(Ctx c, float w, float h) => Inner.Pref(c, w, h);
    }

    internal sealed class PaddingEl : Deco
    {
        private readonly float _l, _t, _r, _b;
        internal PaddingEl(float l, float t, float r, float b) { _l = l; _t = t; _r = r; _b = b; }

        private float In(float w) => Math.Max(0, w - _l - _r);

        internal override float Measure(Ctx c, float w)       => Inner.Measure(c, In(w)) + _t + _b;
        internal override float Pref(Ctx c, float w, float h) => Inner.Pref(c, In(w), h - _t - _b) + _l + _r;
        internal override void  Draw(Ctx c, float x, float y, float w, float h) => Inner.Draw(c, x + _l, y + _t, In(w), h - _t - _b);

        // Pieces keep the side padding; the top goes with the first, the bottom with the last.
        internal override List<Piece> Split(Ctx c, float w)
        {
            var ps = Inner.Split(c, In(w));
            if (ps.Count <= 1) return base.Split(c, w);
            PaddingEl Wrap(Element e, float t, float b) { var p = new PaddingEl(_l, t, _r, b); p.Inner.Child = e; return p; }
            return ps.Select((p, i) => new Piece(Wrap(p.E, i == 0 ? _t : 0, i == ps.Count - 1 ? _b : 0),
                                                 p.Head == null ? null : Wrap(p.Head, 0, 0), p.IsHead)).ToList();
        }
    }

    internal sealed class BackgroundEl : Deco
    {
        internal string Color;

        internal override void Draw(Ctx c, float x, float y, float w, float h)
        {
            c.G.DrawRectangle(new XSolidBrush(Ctx.Color(Color)), x, y, w, h);
            Inner.Draw(c, x, y, w, h);
        }
    }

    internal sealed class BorderEl : Deco
    {
        internal float  L, T, R, B;
        internal string Color = "#000000";

        internal override void Draw(Ctx c, float x, float y, float w, float h)
        {
            Inner.Draw(c, x, y, w, h);
            var col = Ctx.Color(Color);
            if (T > 0) c.G.DrawLine(new XPen(col, T), x, y + T / 2, x + w, y + T / 2);
            if (B > 0) c.G.DrawLine(new XPen(col, B), x, y + h - B / 2, x + w, y + h - B / 2);
            if (L > 0) c.G.DrawLine(new XPen(col, L), x + L / 2, y, x + L / 2, y + h);
            if (R > 0) c.G.DrawLine(new XPen(col, R), x + w - R / 2, y, x + w - R / 2, y + h);
        }
    }

    // The child takes its natural width and sits left, centred or right; text inside follows.
    internal sealed class AlignEl : Deco
    {
        internal int Align;

        private float Width(Ctx c, float w, float h) => Math.Min(w, Inner.Pref(c, w, h));

        internal override float Measure(Ctx c, float w) => Inner.Measure(c, Width(c, w, float.PositiveInfinity));

        internal override void Draw(Ctx c, float x, float y, float w, float h)
        {
            float pw  = Width(c, w, h);
            int   old = c.Align;
            c.Align = Align;
            Inner.Draw(c, x + (w - pw) * Align / 2, y, pw, h);
            c.Align = old;
        }
    }

    internal sealed class HeightEl : Deco
    {
        internal float Min, Max;

        internal override float Measure(Ctx c, float w)       => Math.Clamp(Inner.Measure(c, w), Min, Max);
        internal override float Pref(Ctx c, float w, float h) => Inner.Pref(c, w, Math.Min(h, Max));
        internal override void  Draw(Ctx c, float x, float y, float w, float h) => Inner.Draw(c, x, y, w, Math.Min(h, Max));
    }

    // ── Leaves: line, image ──────────────────────────────────────────────
    internal sealed class LineEl : Element
    {
        internal float  Thickness;
        internal string Color = "#000000";

        internal override float Measure(Ctx c, float w) => Thickness;

        internal override void Draw(Ctx c, float x, float y, float w, float h) =>
            c.G.DrawLine(new XPen(Ctx.Color(Color), Thickness), x, y + Thickness / 2, x + w, y + Thickness / 2);
    }

    internal sealed class ImageEl : Element
    {
        private readonly string _path;
        private XImage _img;
        internal ImageEl(string path) { _path = path; }

        private XImage Img  => _img ??= XImage.FromFile(_path);
        private float  Ratio => (float)(Img.PointHeight / Img.PointWidth);

        internal override float Measure(Ctx c, float w)       => w * Ratio;
        internal override float Pref(Ctx c, float w, float h) => Math.Min(w, h / Ratio);

        internal override void Draw(Ctx c, float x, float y, float w, float h)
        {
            float dw = Pref(c, w, h);
            c.G.DrawImage(Img, x, y, dw, dw * Ratio);
        }
    }

    // ── Text: spans wrapped word by word within the width ───────────────
    internal sealed class Run
    {
        internal string    Text;
        internal int       Kind;                      // 0 text, 1 page number, 2 total pages
        internal TextStyle Style = new TextStyle();
    }

    internal sealed class TextEl : Element
    {
        private static readonly Regex Tokens = new Regex(@"\r?\n|[ \t]+|[^ \t\r\n]+", RegexOptions.Compiled);

        internal readonly List<Run> Runs = new List<Run>();
        internal int? Align;

        private sealed class Frag { internal string Text; internal XFont Font; internal string Color; internal float X, W; }
        private sealed class Line { internal List<Frag> Frags = new List<Frag>(); internal float W, H, Asc; }

        internal Run Add(string text, int kind) { var r = new Run { Text = text, Kind = kind }; Runs.Add(r); return r; }

        private (float, int, int, TextStyle) _key;
        private List<Line> _lines;

        private List<Line> Lay(Ctx c, float w)
        {
            var key = (w, c.Page, c.Total, c.Style);
            if (_lines != null && _key.Equals(key)) return _lines;
            var lines = new List<Line>();
            var line  = new Line();
            var baseF = Ctx.Font(c.Style);

            void Close()
            {
                var last = line.Frags.LastOrDefault();
                if (last != null && last.Text != last.Text.TrimEnd())
                {
                    last.Text = last.Text.TrimEnd();
                    last.W    = c.Width(last.Text, last.Font);
                    line.W    = last.X + last.W;
                }
                if (line.H == 0) { line.H = (float)baseF.GetHeight(); line.Asc = line.H * 0.8f; }
                lines.Add(line);
                line = new Line();
            }

            foreach (var run in Runs)
            {
                var    st   = run.Style.Over(c.Style);
                var    f    = Ctx.Font(st);
                float  lh   = (float)f.GetHeight();
                float  asc  = (float)(f.Size * f.Metrics.Ascent / f.Metrics.UnitsPerEm);
                string text = run.Kind == 1 ? c.Page.ToString() : run.Kind == 2 ? c.Total.ToString() : run.Text ?? "";

                void Append(string tok)
                {
                    var last = line.Frags.LastOrDefault();
                    if (last == null || last.Font != f || last.Color != st.Color)
                        line.Frags.Add(last = new Frag { Text = "", Font = f, Color = st.Color, X = line.W });
                    last.Text += tok;
                    last.W     = c.Width(last.Text, f);
                    line.W     = last.X + last.W;
                    line.H     = Math.Max(line.H, lh);
                    line.Asc   = Math.Max(line.Asc, asc);
                }

                foreach (Match m in Tokens.Matches(text))
                {
                    string tok = m.Value;
                    if (tok.EndsWith('\n')) { Close(); continue; }
                    if (char.IsWhiteSpace(tok[0])) { if (line.Frags.Count > 0) Append(tok); continue; }

                    float tw = c.Width(tok, f);
                    if (line.Frags.Count > 0 && line.W + tw > w) Close();
                    while (tw > w && tok.Length > 1 && line.Frags.Count == 0)
                    {
                        int n = tok.Length - 1;
                        while (n > 1 && c.Width(tok.Substring(0, n), f) > w) n--;
                        Append(tok.Substring(0, n));
                        Close();
                        tok = tok.Substring(n);
                        tw  = c.Width(tok, f);
                    }
                    Append(tok);
                }
            }
            if (line.Frags.Count > 0 || lines.Count == 0) Close();
            _key = key;
            return _lines = lines;
        }

        internal override float Measure(Ctx c, float w)       => Lay(c, w).Sum(l => l.H);
        internal override float Pref(Ctx c, float w, float h) => Math.Min(w, Lay(c, w).Max(l => l.W) + 0.01f);

        internal override void Draw(Ctx c, float x, float y, float w, float h)
        {
            int align = Align ?? c.Align;
            foreach (var line in Lay(c, w))
            {
                float off = (w - line.W) * align / 2;
                foreach (var fr in line.Frags)
                    c.G.DrawString(fr.Text, fr.Font, new XSolidBrush(Ctx.Color(fr.Color)), x + off + fr.X, y + line.Asc);
                y += line.H;
            }
        }
    }

    // ── Column, row, table ───────────────────────────────────────────────
    internal sealed class ColumnEl : Element
    {
        internal readonly List<Slot> Items = new List<Slot>();

        internal override float Measure(Ctx c, float w) => Items.Sum(i => i.Measure(c, w));

        internal override void Draw(Ctx c, float x, float y, float w, float h)
        {
            foreach (var i in Items) { float ih = i.Measure(c, w); i.Draw(c, x, y, w, ih); y += ih; }
        }

        internal override List<Piece> Split(Ctx c, float w) => Items.SelectMany(i => i.Split(c, w)).ToList();
    }

    internal static class Widths
    {
        // Constant parts take their size; relative parts share what is left by weight.
        internal static float[] Of(IList<(bool Rel, float Size)> parts, float w)
        {
            float fixedW = parts.Where(p => !p.Rel).Sum(p => p.Size);
            float relSum = parts.Where(p => p.Rel).Sum(p => p.Size);
            float rest   = Math.Max(0, w - fixedW);
            return parts.Select(p => p.Rel ? (relSum > 0 ? rest * p.Size / relSum : 0) : p.Size).ToArray();
        }
    }

    internal sealed class RowEl : Element
    {
        private readonly List<Slot>              _items = new List<Slot>();
        private readonly List<(bool, float)>     _parts = new List<(bool, float)>();

        internal Slot Add(bool rel, float size) { var s = new Slot(); _items.Add(s); _parts.Add((rel, size)); return s; }

        internal override float Measure(Ctx c, float w)
        {
            var ws = Widths.Of(_parts, w);
            return _items.Select((s, i) => s.Measure(c, ws[i])).DefaultIfEmpty(0).Max();
        }

        internal override void Draw(Ctx c, float x, float y, float w, float h)
        {
            var ws = Widths.Of(_parts, w);
            for (int i = 0; i < _items.Count; i++) { _items[i].Draw(c, x, y, ws[i], h); x += ws[i]; }
        }
    }

    // One line of table cells, laid out for the width it was split at.
    internal sealed class GridRowEl : Element
    {
        internal readonly List<(Slot Cell, float X, float W)> Cells = new List<(Slot, float, float)>();

        internal override float Measure(Ctx c, float w) => Cells.Select(k => k.Cell.Measure(c, k.W)).DefaultIfEmpty(0).Max();

        internal override void Draw(Ctx c, float x, float y, float w, float h)
        {
            foreach (var k in Cells) k.Cell.Draw(c, x + k.X, y, k.W, h);
        }
    }

    internal sealed class TableEl : Element
    {
        internal readonly List<(bool Rel, float Size)> Columns = new List<(bool, float)>();
        internal readonly List<Slot> Head = new List<Slot>();
        internal readonly List<Slot> Body = new List<Slot>();

        // Cells fill the columns left to right; a span that does not fit starts the next line.
        private List<GridRowEl> Grid(List<Slot> cells, float[] ws)
        {
            var rows = new List<GridRowEl>();
            var row  = new GridRowEl();
            int col  = 0;
            foreach (var cell in cells)
            {
                int span = Math.Min(cell.Span, ws.Length);
                if (col + span > ws.Length) { rows.Add(row); row = new GridRowEl(); col = 0; }
                row.Cells.Add((cell, ws.Take(col).Sum(), ws.Skip(col).Take(span).Sum()));
                col += span;
                if (col == ws.Length) { rows.Add(row); row = new GridRowEl(); col = 0; }
            }
            if (row.Cells.Count > 0) rows.Add(row);
            return rows;
        }

        internal override List<Piece> Split(Ctx c, float w)
        {
            if (Columns.Count == 0) return new List<Piece>();
            var ws     = Widths.Of(Columns, w);
            var pieces = new List<Piece>();
            Element head = null;
            if (Head.Count > 0)
            {
                var hc = new ColumnEl();
                hc.Items.AddRange(Grid(Head, ws).Select(r => new Slot { Child = r }));
                head = hc;
                pieces.Add(new Piece(hc, hc, true));
            }
            pieces.AddRange(Grid(Body, ws).Select(r => new Piece(r, head, false)));
            return pieces;
        }

        internal override float Measure(Ctx c, float w) => Split(c, w).Sum(p => p.E.Measure(c, w));

        internal override void Draw(Ctx c, float x, float y, float w, float h)
        {
            foreach (var p in Split(c, w)) { float ph = p.E.Measure(c, w); p.E.Draw(c, x, y, w, ph); y += ph; }
        }
    }

    // ── Renderer: pages, footer, page numbers ────────────────────────────
    internal static class Renderer
    {
        internal static void Write(Document doc, string filePath)
        {
            FontResolver.Install();
            var measure = XGraphics.CreateMeasureContext(new XSize(2000, 2000), XGraphicsUnit.Point, XPageDirection.Downwards);
            var plans   = new List<(PageDescriptor Pd, List<List<(Element E, float Y, float H)>> Pages, float FootH)>();

            foreach (var pd in doc.Pages)
            {
                var   c     = new Ctx { G = measure, Style = pd.Style };
                float m     = pd.MarginPt, cw = pd.PageSize.Width - 2 * m;
                float footH = pd.FooterEl.Measure(c, cw);
                float avail = pd.PageSize.Height - 2 * m - footH;
                var   pages = new List<List<(Element, float, float)>> { new List<(Element, float, float)>() };
                float y     = 0;

                // A piece that does not fit on the rest of the page starts the next one,
                // under its table's header again; a header keeps its first row with it.
                var pieces = pd.ContentEl.Split(c, cw);
                for (int i = 0; i < pieces.Count; i++)
                {
                    var   p    = pieces[i];
                    float h    = p.E.Measure(c, cw);
                    float need = p.IsHead && i + 1 < pieces.Count ? h + pieces[i + 1].E.Measure(c, cw) : h;
                    if (y + need > avail + 0.01f && pages[^1].Count > 0)
                    {
                        pages.Add(new List<(Element, float, float)>());
                        y = 0;
                        if (p.Head != null && !p.IsHead)
                        {
                            float hh = p.Head.Measure(c, cw);
                            pages[^1].Add((p.Head, 0, hh));
                            y = hh;
                        }
                    }
                    pages[^1].Add((p.E, y, h));
                    y += h;
                }
                plans.Add((pd, pages, footH));
            }

            using var pdf   = new PdfDocument();
            int       total = plans.Sum(p => p.Pages.Count), number = 0;
            foreach (var (pd, pages, footH) in plans)
            {
                float m = pd.MarginPt, cw = pd.PageSize.Width - 2 * m;
                foreach (var items in pages)
                {
                    var page = pdf.AddPage();
                    page.Width  = XUnit.FromPoint(pd.PageSize.Width);
                    page.Height = XUnit.FromPoint(pd.PageSize.Height);
                    using var g = XGraphics.FromPdfPage(page);
                    var c = new Ctx { G = g, Style = pd.Style, Page = ++number, Total = total };
                    foreach (var (e, y, h) in items) e.Draw(c, m, m + y, cw, h);
                    pd.FooterEl.Draw(c, m, pd.PageSize.Height - m - footH, cw, footH);
                }
            }
            pdf.Save(filePath);
        }
    }

    // ── Fonts: Arial from the Windows fonts folder, else DejaVu Sans ────
    internal sealed class FontResolver : IFontResolver
    {
        private static readonly object Gate = new object();

        private static readonly string[] Arial  = { "arial.ttf", "arialbd.ttf", "ariali.ttf", "arialbi.ttf" };
        private static readonly string[] DejaVu = { "DejaVuSans.ttf", "DejaVuSans-Bold.ttf", "DejaVuSans-Oblique.ttf", "DejaVuSans-BoldOblique.ttf" };

        internal static void Install()
        {
            lock (Gate) GlobalFontSettings.FontResolver ??= new FontResolver();
        }

        public FontResolverInfo ResolveTypeface(string familyName, bool bold, bool italic)
        {
            int    i   = (bold ? 1 : 0) + (italic ? 2 : 0);
            string win = Environment.GetFolderPath(Environment.SpecialFolder.Fonts);
            string a   = string.IsNullOrEmpty(win) ? null : Path.Combine(win, Arial[i]);
            return new FontResolverInfo(a != null && File.Exists(a) ? a : Path.Combine("/usr/share/fonts/truetype/dejavu", DejaVu[i]));
        }

        public byte[] GetFont(string faceName) => File.ReadAllBytes(faceName);
    }
}
