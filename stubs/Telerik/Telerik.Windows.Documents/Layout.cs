// Stand-in for Telerik.Windows.Documents (Telerik UI for WPF): layout types - alignment, padding, layout boxes,
// document positions - and the namespaces the program imports and takes nothing from.
using System.Collections.Generic;
using System.Linq;
using Telerik.Windows.Documents.Model;

namespace Telerik.Windows.Documents.Layout
{
    public enum RadTextAlignment
    {
        Left,
        Center,
        Right
    }

    public struct PointF
    {
        public static readonly PointF Empty = new PointF();
    }

    public struct SizeF
    {
        public SizeF(float width, float height)
            : this()
        {
            Width = width;
            Height = height;
        }

        internal float Width { get; private set; }
        internal float Height { get; private set; }
    }

    public struct RectangleF
    {
        /// <summary>The rectangle RadDocument.Arrange is given; the document needs none, so it is not kept.</summary>
        public RectangleF(PointF location, SizeF size)
            : this()
        {
        }
    }

    public struct Padding
    {
        public Padding(int left, int top, int right, int bottom)
            : this()
        {
            Left = left;
            Top = top;
            Right = right;
            Bottom = bottom;
        }

        internal int Left { get; private set; }
        internal int Top { get; private set; }
        internal int Right { get; private set; }
        internal int Bottom { get; private set; }
    }

    public abstract class LayoutBox
    {
        public virtual IEnumerable<LayoutBox> Children
        {
            get { return Enumerable.Empty<LayoutBox>(); }
        }
    }

    public class InlineLayoutBox : LayoutBox
    {
        internal InlineLayoutBox(Inline inline)
        {
            AssociatedInline = inline;
        }

        internal Inline AssociatedInline { get; private set; }
    }

    /// <summary>The box of one page of a section; PageNumber counts from 1.</summary>
    public class SectionLayoutBox : LayoutBox
    {
        internal SectionLayoutBox(int pageNumber)
        {
            PageNumber = pageNumber;
        }

        public int PageNumber { get; private set; }
    }

    /// <summary>The document's layout; its children are never read, only counted by a caller that drops the count.</summary>
    public class DocumentLayoutBox : LayoutBox
    {
        internal DocumentLayoutBox()
        {
        }
    }
}

namespace Telerik.Windows.Documents
{
    /// <summary>A place in a document: the inline the caret is on.</summary>
    public class DocumentPosition
    {
        private readonly RadDocument document;

        public DocumentPosition(RadDocument document)
        {
            this.document = document;
        }

        internal Inline Inline { get; private set; }

        public void MoveToInline(Layout.InlineLayoutBox box, int positionInInline)
        {
            Inline = box != null ? box.AssociatedInline : null;
        }

        /// <summary>The section box of the page this position is on: the page the document is being written on.</summary>
        public Layout.SectionLayoutBox GetCurrentSectionBox()
        {
            return new Layout.SectionLayoutBox(document.CurrentPageNumber > 0 ? document.CurrentPageNumber : 1);
        }
    }
}

namespace Telerik.Windows.Documents.DocumentStructure
{
    public static class DocumentStructureCollection
    {
        public static int GetChildrenCount(Layout.LayoutBox box)
        {
            return box == null ? 0 : box.Children.Count();
        }
    }
}

namespace Telerik.Windows.Documents.Model.Styles { internal static class NamespaceMarker { } }
namespace Telerik.Windows.Documents.FormatProviders.Txt { internal static class NamespaceMarker { } }
namespace Telerik.Windows.Documents.FormatProviders.Xaml { internal static class NamespaceMarker { } }
namespace Telerik.Windows.Documents.Flow { internal static class NamespaceMarker { } }
namespace Telerik.Windows.Documents.Flow.FormatProviders.Pdf { internal static class NamespaceMarker { } }
namespace Telerik.Windows.Controls.FormatProviders.Pdf { internal static class NamespaceMarker { } }
namespace Telerik.Windows.Controls.FixedDataDocument { internal static class NamespaceMarker { } }
