// Stand-in for Telerik.Windows.Controls.GridView (Telerik UI for WPF): grid columns, their widths and cell positions.
using System;
using System.ComponentModel;
using System.Globalization;
using System.Reflection;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Markup;
using Telerik.Windows.Controls.GridView;

[assembly: XmlnsDefinition("http://schemas.telerik.com/2008/xaml/presentation", "Telerik.Windows.Controls")]
[assembly: XmlnsDefinition("http://schemas.telerik.com/2008/xaml/presentation", "Telerik.Windows.Controls.GridView")]

namespace Telerik.Windows.Controls
{
    /// <summary>A column width: a number of pixels, "Auto" or a star share, as DataGridLength reads them.</summary>
    [TypeConverter(typeof(GridViewLengthConverter))]
    public struct GridViewLength
    {
        public GridViewLength(double pixels)
            : this(new DataGridLength(pixels))
        {
        }

        internal GridViewLength(DataGridLength length)
            : this()
        {
            Length = length;
        }

        internal DataGridLength Length { get; private set; }
    }

    public class GridViewLengthConverter : TypeConverter
    {
        private static readonly DataGridLengthConverter inner = new DataGridLengthConverter();

        public override bool CanConvertFrom(ITypeDescriptorContext context, Type sourceType)
        {
            return inner.CanConvertFrom(context, sourceType);
        }

        public override object ConvertFrom(ITypeDescriptorContext context, CultureInfo culture, object value)
        {
            return new GridViewLength((DataGridLength)inner.ConvertFrom(context, culture, value));
        }
    }

    /// <summary>
    /// A grid column. The grid shows it through a DataGrid column it builds for it; cells hold the
    /// CellTemplate's content, or (for bound columns) the formatted value of DataMemberBinding.
    /// </summary>
    public class GridViewColumn : FrameworkContentElement
    {
        public GridViewColumn()
        {
            DataColumn = new GridViewCellColumn(this);
        }

        internal GridViewCellColumn DataColumn { get; private set; }

        public object Header
        {
            get { return DataColumn.Header; }
            set { DataColumn.Header = value; }
        }

        /// <summary>
        /// Width is set-only in this stub, so a column's width cannot be read back through it (use
        /// ActualWidth), unlike Telerik's GridViewColumn, where Width can be both read and set.
        /// </summary>
        public GridViewLength Width
        {
            set { DataColumn.Width = value.Length; }
        }

        public double ActualWidth
        {
            get { return DataColumn.ActualWidth; }
        }

        public bool IsReadOnly
        {
            get { return DataColumn.IsReadOnly; }
            set { DataColumn.IsReadOnly = value; }
        }

        /// <summary>
        /// IsVisible is set-only in this stub, so a column's visibility cannot be read back through
        /// it, unlike Telerik's GridViewColumn, where IsVisible can be both read and set.
        /// </summary>
        public bool IsVisible
        {
            set { DataColumn.Visibility = value ? Visibility.Visible : Visibility.Collapsed; }
        }

        public int DisplayIndex
        {
            get { return DataColumn.OwnerGrid != null ? DataColumn.DisplayIndex : -1; }
        }

        private string uniqueName;

        public string UniqueName
        {
            get { return uniqueName ?? DefaultUniqueName(); }
            set { uniqueName = value; }
        }

        protected virtual string DefaultUniqueName()
        {
            return Name;
        }

        public DataTemplate CellTemplate { get; set; }
        public TextAlignment TextAlignment { get; set; }
        /// <summary>
        /// HeaderTextAlignment is only stored in this stub and nothing here reads it, so headers
        /// keep the DataGrid's default alignment, whereas in Telerik's RadGridView it aligns the
        /// column's header text.
        /// </summary>
        public TextAlignment HeaderTextAlignment { get; set; }

        /// <summary>The element a cell of this column shows for the item.</summary>
        internal virtual FrameworkElement CreateCellElement(object dataItem, bool editing)
        {
            if (CellTemplate == null) return new TextBlock();
            return CellTemplate.LoadContent() as FrameworkElement ?? new ContentPresenter { Content = dataItem, ContentTemplate = CellTemplate };
        }

        internal virtual void CommitEdit(FrameworkElement editingElement)
        {
        }
    }

    public class GridViewBoundColumnBase : GridViewColumn
    {
        public Binding DataMemberBinding { get; set; }
        public string DataFormatString { get; set; }

        protected override string DefaultUniqueName()
        {
            return DataMemberBinding != null && DataMemberBinding.Path != null ? DataMemberBinding.Path.Path : base.DefaultUniqueName();
        }

        /// <summary>The value DataMemberBinding reads from the item (its property path walked by reflection).</summary>
        public object GetValueForItem(object item)
        {
            if (DataMemberBinding == null || DataMemberBinding.Path == null || string.IsNullOrEmpty(DataMemberBinding.Path.Path)) return item;
            object value = item;
            foreach (string part in DataMemberBinding.Path.Path.Split('.'))
            {
                if (value == null) return null;
                PropertyInfo property = value.GetType().GetProperty(part);
                value = property != null ? property.GetValue(value, null) : null;
            }
            if (DataMemberBinding.Converter != null)
            {
                value = DataMemberBinding.Converter.Convert(value, typeof(object), DataMemberBinding.ConverterParameter, CultureInfo.CurrentCulture);
            }
            if (!string.IsNullOrEmpty(DataFormatString) && value != null)
            {
                value = string.Format(CultureInfo.CurrentCulture, DataFormatString.Contains("{") ? DataFormatString : "{0:" + DataFormatString + "}", value);
            }
            return value;
        }

        private Binding CopyBinding(BindingMode mode)
        {
            var copy = new Binding
            {
                Path = DataMemberBinding.Path,
                Converter = DataMemberBinding.Converter,
                ConverterParameter = DataMemberBinding.ConverterParameter,
                Mode = mode,
                UpdateSourceTrigger = UpdateSourceTrigger.Explicit
            };
            if (!string.IsNullOrEmpty(DataFormatString) && mode == BindingMode.OneWay)
            {
                copy.StringFormat = DataFormatString;
            }
            return copy;
        }

        internal override FrameworkElement CreateCellElement(object dataItem, bool editing)
        {
            if (CellTemplate != null || DataMemberBinding == null) return base.CreateCellElement(dataItem, editing);
            if (editing && !IsReadOnly)
            {
                var box = new TextBox { TextAlignment = TextAlignment };
                box.SetBinding(TextBox.TextProperty, CopyBinding(BindingMode.TwoWay));
                return box;
            }
            var block = new TextBlock { TextAlignment = TextAlignment, VerticalAlignment = VerticalAlignment.Center };
            block.SetBinding(TextBlock.TextProperty, CopyBinding(BindingMode.OneWay));
            return block;
        }

        internal override void CommitEdit(FrameworkElement editingElement)
        {
            TextBox box = editingElement as TextBox;
            if (box == null) return;
            BindingExpression expression = box.GetBindingExpression(TextBox.TextProperty);
            if (expression != null) expression.UpdateSource();
        }
    }

    public class GridViewDataColumn : GridViewBoundColumnBase
    {
    }

    public class GridViewCellInfo
    {
        public GridViewCellInfo(object item, GridViewColumn column)
        {
            Item = item;
            Column = column;
        }

        internal object Item { get; private set; }
        internal GridViewColumn Column { get; private set; }
    }

    /// <summary>The DataGrid column that stands for a GridViewColumn: its cells are GridViewCells.</summary>
    internal class GridViewCellColumn : DataGridColumn
    {
        public GridViewCellColumn(GridViewColumn owner)
        {
            Owner = owner;
        }

        public GridViewColumn Owner { get; private set; }

        internal DataGrid OwnerGrid
        {
            get { return DataGridOwner; }
        }

        protected override FrameworkElement GenerateElement(DataGridCell cell, object dataItem)
        {
            return new Telerik.Windows.Controls.GridView.GridViewCell(Owner, Owner.CreateCellElement(dataItem, false));
        }

        protected override FrameworkElement GenerateEditingElement(DataGridCell cell, object dataItem)
        {
            return new Telerik.Windows.Controls.GridView.GridViewCell(Owner, Owner.CreateCellElement(dataItem, true));
        }

        protected override object PrepareCellForEdit(FrameworkElement editingElement, RoutedEventArgs editingEventArgs)
        {
            var cell = editingElement as Telerik.Windows.Controls.GridView.GridViewCell;
            var box = cell != null ? cell.Content as TextBox : null;
            if (box != null)
            {
                box.Focus();
                box.SelectAll();
                return box.Text;
            }
            return null;
        }

        protected override bool CommitCellEdit(FrameworkElement editingElement)
        {
            var cell = editingElement as Telerik.Windows.Controls.GridView.GridViewCell;
            if (cell != null) Owner.CommitEdit(cell.Content as FrameworkElement);
            return true;
        }
    }
}
