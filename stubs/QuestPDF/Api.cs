// Stands in for QuestPDF (not served here): own code on PDFsharp 6.2.4, written from the
// calls in PayrollApp's Reports/*.cs. Only the members those reports call.
using System;
using System.Collections.Generic;
using QuestPDF.Fluent;
using QuestPDF.Infrastructure;
using QuestPDF.Layout;

namespace QuestPDF
{
    public static class Settings
    {
        public static LicenseType? License { get; set; }
    }
}

namespace QuestPDF.Infrastructure
{
    public enum LicenseType { Community, Professional, Enterprise }

    public enum FontWeight { Normal = 400, Bold = 700 }

    public interface IContainer { }

    public interface ITableCellContainer : IContainer { }

    public interface IDocumentContainer
    {
        void Page(Action<PageDescriptor> handler);
    }

    // ── Text style (null = inherit from the page default) ───────────────
    public sealed class TextStyle
    {
        internal float? Size;
        internal string Family;
        internal bool?  IsBold;
        internal bool?  IsItalic;
        internal string Color;

        public TextStyle FontSize(float size)     { var s = Copy(); s.Size   = size;   return s; }
        public TextStyle FontFamily(string name)  { var s = Copy(); s.Family = name;   return s; }

        internal TextStyle Copy() => (TextStyle)MemberwiseClone();

        internal TextStyle Over(TextStyle b) => new TextStyle
        {
            Size     = Size     ?? b.Size,
            Family   = Family   ?? b.Family,
            IsBold   = IsBold   ?? b.IsBold,
            IsItalic = IsItalic ?? b.IsItalic,
            Color    = Color    ?? b.Color
        };
    }
}

namespace QuestPDF.Helpers
{
    public sealed class PageSize
    {
        public float Width  { get; }
        public float Height { get; }

        public PageSize(float width, float height) { Width = width; Height = height; }

        public PageSize Landscape() => new PageSize(Math.Max(Width, Height), Math.Min(Width, Height));
    }

    public static class PageSizes
    {
        public static PageSize A4 => new PageSize(595.28f, 841.89f);
    }

    public static class Colors
    {
        public static readonly string White = "#FFFFFF";
    }
}

namespace QuestPDF.Fluent
{
    using QuestPDF.Helpers;

    // ── Document and page ────────────────────────────────────────────────
    public sealed class Document : IDocumentContainer
    {
        internal readonly List<PageDescriptor> Pages = new List<PageDescriptor>();

        private Document() { }

        public static Document Create(Action<IDocumentContainer> handler)
        {
            var doc = new Document();
            handler(doc);
            return doc;
        }

        void IDocumentContainer.Page(Action<PageDescriptor> handler)
        {
            var page = new PageDescriptor();
            handler(page);
            Pages.Add(page);
        }

        public void GeneratePdf(string filePath) => Renderer.Write(this, filePath);
    }

    public sealed class PageDescriptor
    {
        internal PageSize  PageSize  = PageSizes.A4;
        internal float     MarginPt;
        internal TextStyle Style     = new TextStyle { Size = 12, Family = "Arial", IsBold = false, IsItalic = false, Color = "#000000" };
        internal Slot      ContentEl = new Slot();
        internal Slot      FooterEl  = new Slot();

        public void Size(PageSize size)                           => PageSize  = size;
        public void Margin(float value)                           => MarginPt  = value;
        public void DefaultTextStyle(Func<TextStyle, TextStyle> f) => Style     = f(Style.Copy()).Over(Style);
        public IContainer Content()                               => ContentEl;
        public IContainer Footer()                                => FooterEl;
    }

    // ── Column, row, table ───────────────────────────────────────────────
    public sealed class ColumnDescriptor
    {
        internal readonly ColumnEl El = new ColumnEl();

        public IContainer Item() { var s = new Slot(); El.Items.Add(s); return s; }
    }

    public sealed class RowDescriptor
    {
        internal readonly RowEl El = new RowEl();

        public IContainer RelativeItem(float size = 1) => El.Add(true, size);
        public IContainer ConstantItem(float size)     => El.Add(false, size);
    }

    public sealed class TableColumnsDefinitionDescriptor
    {
        internal readonly List<(bool Rel, float Size)> Columns = new List<(bool, float)>();

        public void RelativeColumn(float size = 1) => Columns.Add((true, size));
        public void ConstantColumn(float size)     => Columns.Add((false, size));
    }

    public sealed class TableCellDescriptor
    {
        internal readonly List<Slot> Cells = new List<Slot>();

        public ITableCellContainer Cell() { var s = new Slot(); Cells.Add(s); return s; }
    }

    public sealed class TableDescriptor
    {
        internal readonly TableEl El = new TableEl();

        public void ColumnsDefinition(Action<TableColumnsDefinitionDescriptor> handler)
        {
            var d = new TableColumnsDefinitionDescriptor();
            handler(d);
            El.Columns.AddRange(d.Columns);
        }

        public void Header(Action<TableCellDescriptor> handler)
        {
            var d = new TableCellDescriptor();
            handler(d);
            El.Head.AddRange(d.Cells);
        }

        public ITableCellContainer Cell() { var s = new Slot(); El.Body.Add(s); return s; }
    }

    // ── Text descriptors (style methods keep the derived type) ──────────
    public class TextSpanDescriptor
    {
        internal readonly Run Run;
        internal TextSpanDescriptor(Run run) { Run = run; }
    }

    public sealed class TextPageNumberDescriptor : TextSpanDescriptor
    {
        internal TextPageNumberDescriptor(Run run) : base(run) { }
    }

    public sealed class TextBlockDescriptor : TextSpanDescriptor
    {
        private readonly TextEl _el;
        internal TextBlockDescriptor(TextEl el) : base(el.Runs[0]) { _el = el; }

        public TextBlockDescriptor AlignLeft()   { _el.Align = 0; return this; }
        public TextBlockDescriptor AlignCenter() { _el.Align = 1; return this; }
        public TextBlockDescriptor AlignRight()  { _el.Align = 2; return this; }
    }

    public sealed class TextDescriptor
    {
        internal readonly TextEl El = new TextEl();

        public TextSpanDescriptor       Span(string text)    => new TextSpanDescriptor(El.Add(text, 0));
        public TextPageNumberDescriptor CurrentPageNumber()  => new TextPageNumberDescriptor(El.Add(null, 1));
        public TextPageNumberDescriptor TotalPages()         => new TextPageNumberDescriptor(El.Add(null, 2));
    }

    public sealed class LineDescriptor
    {
        private readonly LineEl _el;
        internal LineDescriptor(LineEl el) { _el = el; }

        public LineDescriptor LineColor(string color) { _el.Color = color; return this; }
    }

    public static class TextSpanExtensions
    {
        public static T FontSize<T>(this T d, float size)     where T : TextSpanDescriptor { d.Run.Style.Size     = size;  return d; }
        public static T FontColor<T>(this T d, string color)  where T : TextSpanDescriptor { d.Run.Style.Color    = color; return d; }
        public static T Bold<T>(this T d)                     where T : TextSpanDescriptor { d.Run.Style.IsBold   = true;  return d; }
        public static T Italic<T>(this T d)                   where T : TextSpanDescriptor { d.Run.Style.IsItalic = true;  return d; }
        public static T Weight<T>(this T d, FontWeight w)     where T : TextSpanDescriptor { d.Run.Style.IsBold   = w >= FontWeight.Bold; return d; }
    }

    // ── Container chain ──────────────────────────────────────────────────
    public static class ContainerExtensions
    {
        private static IContainer Put(IContainer c, Deco el) { ((Slot)c).Child = el; return el.Inner; }

        public static void Column(this IContainer c, Action<ColumnDescriptor> handler)
        {
            var d = new ColumnDescriptor();
            handler(d);
            ((Slot)c).Child = d.El;
        }

        public static void Row(this IContainer c, Action<RowDescriptor> handler)
        {
            var d = new RowDescriptor();
            handler(d);
            ((Slot)c).Child = d.El;
        }

        public static void Table(this IContainer c, Action<TableDescriptor> handler)
        {
            var d = new TableDescriptor();
            handler(d);
            ((Slot)c).Child = d.El;
        }

        public static TextBlockDescriptor Text(this IContainer c, string text)
        {
            var el = new TextEl();
            el.Add(text ?? "", 0);
            ((Slot)c).Child = el;
            return new TextBlockDescriptor(el);
        }

        public static void Text(this IContainer c, Action<TextDescriptor> handler)
        {
            var d = new TextDescriptor();
            handler(d);
            ((Slot)c).Child = d.El;
        }

        public static void Image(this IContainer c, string filePath) => ((Slot)c).Child = new ImageEl(filePath);

        public static LineDescriptor LineHorizontal(this IContainer c, float thickness)
        {
            var el = new LineEl { Thickness = thickness };
            ((Slot)c).Child = el;
            return new LineDescriptor(el);
        }

        public static IContainer Element(this IContainer c, Func<IContainer, IContainer> handler) => handler(c);

        public static ITableCellContainer ColumnSpan(this ITableCellContainer c, uint span) { ((Slot)c).Span = (int)Math.Max(1, span); return c; }

        public static IContainer Padding(this IContainer c, float v)         => Put(c, new PaddingEl(v, v, v, v));
        public static IContainer PaddingLeft(this IContainer c, float v)     => Put(c, new PaddingEl(v, 0, 0, 0));
        public static IContainer PaddingTop(this IContainer c, float v)      => Put(c, new PaddingEl(0, v, 0, 0));
        public static IContainer PaddingBottom(this IContainer c, float v)   => Put(c, new PaddingEl(0, 0, 0, v));
        public static IContainer PaddingVertical(this IContainer c, float v) => Put(c, new PaddingEl(0, v, 0, v));

        public static IContainer Background(this IContainer c, string color) => Put(c, new BackgroundEl { Color = color });
        public static IContainer Border(this IContainer c, float w)          => Put(c, new BorderEl { L = w, T = w, R = w, B = w });
        public static IContainer BorderBottom(this IContainer c, float w)    => Put(c, new BorderEl { B = w });

        public static IContainer BorderColor(this IContainer c, string color)
        {
            if (((Slot)c).Owner is BorderEl b) b.Color = color;
            return c;
        }

        public static IContainer AlignLeft(this IContainer c)   => Put(c, new AlignEl { Align = 0 });
        public static IContainer AlignCenter(this IContainer c) => Put(c, new AlignEl { Align = 1 });
        public static IContainer AlignRight(this IContainer c)  => Put(c, new AlignEl { Align = 2 });

        public static IContainer Height(this IContainer c, float h)    => Put(c, new HeightEl { Min = h, Max = h });
        public static IContainer MaxHeight(this IContainer c, float h) => Put(c, new HeightEl { Min = 0, Max = h });
    }
}
