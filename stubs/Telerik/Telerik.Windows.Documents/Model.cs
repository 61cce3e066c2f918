// Stand-in for Telerik.Windows.Documents (Telerik UI for WPF): the RadDocument model - sections, paragraphs, spans,
// tables, headers and footers, and code-based fields.
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Text;
using System.Windows;
using Telerik.Windows.Documents.Layout;
using Color = System.Windows.Media.Color;

namespace Telerik.Windows.Documents.Model
{
    public enum DocumentLayoutMode
    {
        Paged
    }

    public enum FieldDisplayMode
    {
        Result
    }

    public enum BorderStyle
    {
        None,
        Single,
        Dotted,
        Double
    }

    public abstract class DocumentElement
    {
        internal DocumentElement Parent { get; set; }

        internal RadDocument Document
        {
            get
            {
                DocumentElement element = this;
                while (element != null && !(element is RadDocument)) element = element.Parent;
                return element as RadDocument;
            }
        }
    }

    /// <summary>The children of a document element; adding one makes this element its parent.</summary>
    public class DocumentElementCollection<T> : Collection<T> where T : DocumentElement
    {
        private readonly DocumentElement owner;

        internal DocumentElementCollection(DocumentElement owner)
        {
            this.owner = owner;
        }

        public T First
        {
            get { return Count > 0 ? this[0] : null; }
        }

        protected override void InsertItem(int index, T item)
        {
            item.Parent = owner;
            base.InsertItem(index, item);
        }
    }

    public class RadDocument : DocumentElement
    {
        /// <summary>The size Measure is given to lay a document out without limits.</summary>
        public static readonly SizeF MAX_DOCUMENT_SIZE = new SizeF(float.PositiveInfinity, float.PositiveInfinity);

        /// <summary>A US Letter page in device-independent pixels (1/96 inch).</summary>
        internal static readonly SizeF PageSize = new SizeF(816, 1056);

        public RadDocument()
        {
            Sections = new DocumentElementCollection<Section>(this);
            SectionDefaultPageMargin = new Padding(96, 96, 96, 96);
            CaretPosition = new DocumentPosition(this);
            DocumentLayoutBox = new DocumentLayoutBox();
        }

        public DocumentElementCollection<Section> Sections { get; private set; }
        public Padding SectionDefaultPageMargin { get; set; }
        public DocumentLayoutMode LayoutMode { get; set; }
        public SizeF DesiredSize { get; private set; }
        public DocumentPosition CaretPosition { get; private set; }
        public DocumentLayoutBox DocumentLayoutBox { get; private set; }

        /// <summary>The page the document is being written on, counted from 1 (kept by the exporter).</summary>
        internal int CurrentPageNumber { get; set; }

        /// <summary>
        /// This stub lays no content out: DesiredSize is only the available size capped at one US
        /// Letter page, so it comes out the same for an empty document and a long one.
        /// RadDocument.Measure in the library measures the document's actual content.
        /// </summary>
        public void Measure(SizeF availableSize)
        {
            float width = float.IsInfinity(availableSize.Width) ? PageSize.Width : Math.Min(availableSize.Width, PageSize.Width);
            float height = float.IsInfinity(availableSize.Height) ? PageSize.Height : Math.Min(availableSize.Height, PageSize.Height);
            DesiredSize = new SizeF(width, height);
        }

        /// <summary>Each page is laid out as it is written, so there is nothing to arrange beforehand.</summary>
        public void Arrange(RectangleF finalRect)
        {
        }

        public void MeasureAndArrangeInDefaultSize()
        {
            Measure(MAX_DOCUMENT_SIZE);
            Arrange(new RectangleF(PointF.Empty, DesiredSize));
        }

        /// <summary>Puts a field at the caret: after the inline the caret is on, or at the end of the last paragraph.</summary>
        public void InsertField(Field field, FieldDisplayMode displayMode)
        {
            var start = new FieldRangeStart(field) { DisplayMode = displayMode };
            Inline at = CaretPosition.Inline;
            Paragraph paragraph = at != null ? at.Parent as Paragraph : AllParagraphs().LastOrDefault();
            if (paragraph == null)
            {
                if (Sections.Count == 0) Sections.Add(new Section());
                paragraph = new Paragraph();
                Sections[Sections.Count - 1].Blocks.Add(paragraph);
            }
            // The field always goes after the whole inline the caret is on, never inside it. In
            // the library, a caret placed within a span's text splits the span and puts the field
            // at that point.
            int index = at != null ? paragraph.Inlines.IndexOf(at) + 1 : paragraph.Inlines.Count;
            paragraph.Inlines.Insert(index, start);
            field.Document = this;
            start.UpdateResult();
        }

        /// <summary>Works out the result of every field in the document (and its headers and footers).</summary>
        public void UpdateAllFields(FieldDisplayMode displayMode)
        {
            foreach (FieldRangeStart start in AllInlines().OfType<FieldRangeStart>())
            {
                start.DisplayMode = displayMode;
                start.UpdateResult();
            }
            foreach (Section section in Sections)
            {
                foreach (HeaderFooterBase part in new HeaderFooterBase[] { section.Headers.Default, section.Footers.Default })
                {
                    if (part != null && part.Body != null && part.Body != this) part.Body.UpdateAllFields(displayMode);
                }
            }
        }

        internal IEnumerable<Paragraph> AllParagraphs()
        {
            return Sections.SelectMany(s => Paragraphs(s.Blocks));
        }

        internal static IEnumerable<Paragraph> Paragraphs(IEnumerable<Block> blocks)
        {
            foreach (Block block in blocks)
            {
                Paragraph paragraph = block as Paragraph;
                if (paragraph != null) yield return paragraph;
                Table table = block as Table;
                if (table == null) continue;
                foreach (TableRow row in table.Rows)
                {
                    foreach (TableCell cell in row.Cells)
                    {
                        foreach (Paragraph inner in Paragraphs(cell.Blocks)) yield return inner;
                    }
                }
            }
        }

        internal IEnumerable<Inline> AllInlines()
        {
            return AllParagraphs().SelectMany(p => p.Inlines);
        }
    }

    public class Section : DocumentElement
    {
        public Section()
        {
            Blocks = new DocumentElementCollection<Block>(this);
            Headers = new Headers();
            Footers = new Footers();
        }

        public DocumentElementCollection<Block> Blocks { get; private set; }
        public Headers Headers { get; private set; }
        public Footers Footers { get; private set; }
    }

    public abstract class HeaderFooterBase
    {
        public RadDocument Body { get; set; }
    }

    public class Header : HeaderFooterBase
    {
    }

    public class Footer : HeaderFooterBase
    {
    }

    public class Headers
    {
        public Header Default { get; set; }
    }

    public class Footers
    {
        public Footer Default { get; set; }
    }

    public abstract class Block : DocumentElement
    {
    }

    public class Paragraph : Block
    {
        private RadTextAlignment? textAlignment;

        public Paragraph()
        {
            Inlines = new DocumentElementCollection<Inline>(this);
            FontSize = 14.67;
            SpacingAfter = 12;
        }

        public DocumentElementCollection<Inline> Inlines { get; private set; }

        /// <summary>The paragraph's own alignment, or else the alignment of the table cell it is in.</summary>
        public RadTextAlignment TextAlignment
        {
            get
            {
                if (textAlignment.HasValue) return textAlignment.Value;
                TableCell cell = Parent as TableCell;
                return cell != null && cell.TextAlignment.HasValue ? cell.TextAlignment.Value : RadTextAlignment.Left;
            }
            set { textAlignment = value; }
        }

        public double FontSize { get; set; }
        public double SpacingBefore { get; set; }
        public double SpacingAfter { get; set; }
        public double RightIndent { get; set; }
    }

    public abstract class Inline : DocumentElement
    {
        private readonly List<LayoutBox> layoutBoxes = new List<LayoutBox>();

        protected Inline()
        {
            layoutBoxes.Add(new InlineLayoutBox(this));
        }

        /// <summary>The layout boxes this inline is shown in; this layout puts each inline in one box.</summary>
        public IEnumerable<LayoutBox> GetAssociatedLayoutBoxes()
        {
            return layoutBoxes;
        }

        /// <summary>The text this inline shows.</summary>
        internal abstract string DisplayText { get; }

        internal virtual double? OwnFontSize
        {
            get { return null; }
        }

        internal virtual FontWeight OwnFontWeight
        {
            get { return FontWeights.Normal; }
        }
    }

    public class Span : Inline
    {
        public string Text { get; set; }
        public double? FontSize { get; set; }
        public FontWeight FontWeight { get; set; }

        internal override string DisplayText
        {
            get { return Text ?? string.Empty; }
        }

        internal override double? OwnFontSize
        {
            get { return FontSize; }
        }

        internal override FontWeight OwnFontWeight
        {
            get { return FontWeight; }
        }
    }

    /// <summary>Where a field stands in a paragraph; shows the field's result (or code).</summary>
    internal class FieldRangeStart : Inline
    {
        private string shown = string.Empty;

        public FieldRangeStart(Field field)
        {
            Field = field;
        }

        internal Field Field { get; private set; }
        internal FieldDisplayMode DisplayMode { get; set; }

        internal void UpdateResult()
        {
            if (Field.Document == null) Field.Document = Document;
            shown = Field.GetResult().ToString();
        }

        internal override string DisplayText
        {
            get
            {
                // A page-dependent field is worked out again on every page the exporter writes.
                if (Field.Document != null && Field.Document.CurrentPageNumber > 0) UpdateResult();
                return shown;
            }
        }
    }

    /// <summary>A piece of document content: here, the text of its paragraphs.</summary>
    public class DocumentFragment
    {
        internal DocumentFragment(string text)
        {
            Text = text ?? string.Empty;
        }

        internal string Text { get; private set; }

        public override string ToString()
        {
            return Text;
        }
    }

    public abstract class Field
    {
        public RadDocument Document { get; internal set; }

        public abstract string FieldTypeName { get; }

        public abstract Field CreateInstance();

        protected abstract DocumentFragment GetResultFragment();

        internal DocumentFragment GetResult()
        {
            return GetResultFragment();
        }

        protected DocumentFragment CreateFragmentFromText(string text)
        {
            return new DocumentFragment(text);
        }
    }

    public abstract class CodeBasedField : Field
    {
    }

    public static class CodeBasedFieldFactory
    {
        /// <summary>Nothing looks a field type up, so the registration is not kept.</summary>
        public static void RegisterFieldType(string fieldTypeName, Func<CodeBasedField> factory)
        {
        }
    }

    public class Table : Block
    {
        public Table()
        {
            Rows = new DocumentElementCollection<TableRow>(this);
            CellPadding = new Padding(5, 0, 5, 0);
        }

        public DocumentElementCollection<TableRow> Rows { get; private set; }
        public Padding CellPadding { get; set; }
    }

    public class TableRow : DocumentElement
    {
        public TableRow()
        {
            Cells = new DocumentElementCollection<TableCell>(this);
        }

        public DocumentElementCollection<TableCell> Cells { get; private set; }
    }

    public class TableCell : DocumentElement
    {
        public TableCell()
        {
            Blocks = new DocumentElementCollection<Block>(this);
            Borders = new TableCellBorders(0, 0, 0, 0, BorderStyle.None);
            ColumnSpan = 1;
        }

        public DocumentElementCollection<Block> Blocks { get; private set; }
        public TableWidthUnit PreferredWidth { get; set; }
        public TableCellBorders Borders { get; set; }
        public int ColumnSpan { get; set; }
        public RadTextAlignment? TextAlignment { get; set; }
    }

    /// <summary>A fixed width in device-independent pixels.</summary>
    public class TableWidthUnit
    {
        public TableWidthUnit(float value)
        {
            Value = value;
        }

        internal float Value { get; private set; }
    }

    public class Border
    {
        internal Border(float thickness, BorderStyle style)
        {
            Thickness = thickness;
            Style = style;
        }

        internal float Thickness { get; private set; }
        public BorderStyle Style { get; private set; }
    }

    /// <summary>A cell's four borders; All is the border they share (the left one when they differ).</summary>
    public class TableCellBorders
    {
        public TableCellBorders(float left, float top, float right, float bottom, BorderStyle style)
        {
            Left = new Border(left, style);
            Top = new Border(top, style);
            Right = new Border(right, style);
            Bottom = new Border(bottom, style);
        }

        /// <summary>The colour is not kept: the PDF writer draws every border black.</summary>
        public TableCellBorders(float left, float top, float right, float bottom, BorderStyle style, Color color)
            : this(left, top, right, bottom, style)
        {
        }

        internal Border Left { get; private set; }
        internal Border Top { get; private set; }
        internal Border Right { get; private set; }
        internal Border Bottom { get; private set; }

        public Border All
        {
            get { return Left; }
        }
    }
}
