// Stand-in for Telerik.Windows.Controls.GridView (Telerik UI for WPF): RadGridView, built on a WPF DataGrid it hosts.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.Linq;
using System.Reflection;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Threading;
using Telerik.Windows.Controls.GridView;
using Telerik.Windows.Data;

namespace Telerik.Windows.Controls
{
    /// <summary>
    /// Carries no data in this stub, unlike Telerik's, whose arguments give the edited cell, its
    /// old and new values and the edit action.
    /// </summary>
    public class GridViewCellEditEndedEventArgs : RadRoutedEventArgs
    {
    }

    public class RadGridView : GridViewDataControl
    {
    }
}

namespace Telerik.Windows.Controls.GridView
{
    /// <summary>
    /// The grid: shows Items (its ItemsSource, paged by DataItemCollection) in the
    /// columns of Columns, through a DataGrid whose rows are GridViewRows.
    /// </summary>
    public class GridViewDataControl : Control
    {
        public static readonly DependencyProperty ItemsSourceProperty =
            DependencyProperty.Register("ItemsSource", typeof(IEnumerable), typeof(GridViewDataControl), new PropertyMetadata(null, (d, e) => ((GridViewDataControl)d).OnItemsSourceChanged((IEnumerable)e.NewValue)));

        public static readonly DependencyProperty SelectedItemProperty =
            DependencyProperty.Register("SelectedItem", typeof(object), typeof(GridViewDataControl), new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, (d, e) => ((GridViewDataControl)d).OnSelectedItemChanged(e.NewValue)));

        private readonly GridViewDataGrid grid;
        private bool autoColumns;

        public GridViewDataControl()
        {
            Items = new DataItemCollection();
            Columns = new ObservableCollection<GridViewColumn>();
            Columns.CollectionChanged += ColumnsChanged;
            AutoGenerateColumns = true;
            ShowColumnHeaders = true;

            grid = new GridViewDataGrid(this)
            {
                AutoGenerateColumns = false,
                CanUserAddRows = false,
                CanUserDeleteRows = false,
                SelectionUnit = DataGridSelectionUnit.FullRow,
                HeadersVisibility = DataGridHeadersVisibility.All,
                ItemsSource = Items
            };
            grid.SelectionChanged += InnerSelectionChanged;
            grid.CellEditEnding += InnerCellEditEnding;
            grid.Sorting += (s, e) => e.Handled = !CanUserSortColumns;
            AddVisualChild(grid);
            AddLogicalChild(grid);
        }

        public event EventHandler<GridViewCellEditEndedEventArgs> CellEditEnded;
        public event EventHandler<EventArgs> DataLoaded;

        public DataItemCollection Items { get; private set; }
        public ObservableCollection<GridViewColumn> Columns { get; private set; }

        public ObservableCollection<GroupDescriptorBase> GroupDescriptors
        {
            get { return Items.GroupDescriptors; }
        }

        public IEnumerable ItemsSource
        {
            get { return (IEnumerable)GetValue(ItemsSourceProperty); }
            set { SetValue(ItemsSourceProperty, value); }
        }

        public object SelectedItem
        {
            get { return GetValue(SelectedItemProperty); }
            set { SetValue(SelectedItemProperty, value); }
        }

        public IList SelectedItems
        {
            get { return grid.SelectedItems; }
        }

        public SelectionMode SelectionMode
        {
            get { return grid.SelectionMode == DataGridSelectionMode.Single ? SelectionMode.Single : SelectionMode.Extended; }
            // Multiple is stored as Extended, so clicks do not toggle items one by one and the
            // getter then reports Extended; Telerik's grid keeps Multiple as a mode of its own.
            set { grid.SelectionMode = value == SelectionMode.Single ? DataGridSelectionMode.Single : DataGridSelectionMode.Extended; }
        }

        public bool IsReadOnly
        {
            get { return grid.IsReadOnly; }
            set { grid.IsReadOnly = value; }
        }

        public bool AutoGenerateColumns { get; set; }

        public bool CanUserSortColumns
        {
            get { return grid.CanUserSortColumns; }
            set { grid.CanUserSortColumns = value; }
        }

        public bool ShowColumnHeaders
        {
            get { return (grid == null ? DataGridHeadersVisibility.All : grid.HeadersVisibility & DataGridHeadersVisibility.Column) != 0; }
            set
            {
                if (grid == null) return;
                grid.HeadersVisibility = value ? grid.HeadersVisibility | DataGridHeadersVisibility.Column : grid.HeadersVisibility & ~DataGridHeadersVisibility.Column;
            }
        }

        public Visibility RowIndicatorVisibility
        {
            get { return (grid.HeadersVisibility & DataGridHeadersVisibility.Row) != 0 ? Visibility.Visible : Visibility.Collapsed; }
            set { grid.HeadersVisibility = value == Visibility.Visible ? grid.HeadersVisibility | DataGridHeadersVisibility.Row : grid.HeadersVisibility & ~DataGridHeadersVisibility.Row; }
        }

        /// <summary>
        /// ShowGroupPanel, ShowColumnFooters and ShowColumnSortIndexes are only stored in this stub
        /// and change nothing on screen; in Telerik they show the group panel, the column footers
        /// and the sort indexes in the headers.
        /// </summary>
        public bool ShowGroupPanel { get; set; }
        public bool ShowColumnFooters { get; set; }
        public bool ShowColumnSortIndexes { get; set; }

        public DefaultKeyboardCommandProvider KeyboardCommandProvider { get; set; }

        public ItemContainerGenerator ItemContainerGenerator
        {
            get { return grid.ItemContainerGenerator; }
        }

        public object CurrentItem
        {
            get { return grid.CurrentItem; }
            set { grid.CurrentItem = value; }
        }

        public GridViewColumn CurrentColumn
        {
            get
            {
                var column = grid.CurrentColumn as GridViewCellColumn;
                return column != null ? column.Owner : null;
            }
            set { grid.CurrentColumn = value != null ? value.DataColumn : null; }
        }

        /// <summary>
        /// Can only be set in this stub; Telerik's CurrentCellInfo can also be read. A null value,
        /// or one lacking its item or column, is ignored here.
        /// </summary>
        public GridViewCellInfo CurrentCellInfo
        {
            set
            {
                if (value == null || value.Item == null || value.Column == null) return;
                grid.CurrentCell = new DataGridCellInfo(value.Item, value.Column.DataColumn);
            }
        }

        public GridViewCell CurrentCell
        {
            get
            {
                var row = grid.ItemContainerGenerator.ContainerFromItem(grid.CurrentItem) as GridViewRow;
                var column = CurrentColumn;
                return row == null || column == null ? null : row.Cells.FirstOrDefault(c => c.Column == column);
            }
        }

        /// <summary>Reads the items again from the source, as they are now.</summary>
        public void Rebind()
        {
            Items.Refresh();
            RaiseDataLoaded();
        }

        public void ScrollIntoView(object item)
        {
            grid.ScrollIntoView(item);
        }

        public void SelectAll()
        {
            if (grid.SelectionMode == DataGridSelectionMode.Single)
            {
                SelectedItem = Items.Count > 0 ? Items[0] : null;
                return;
            }
            grid.SelectAll();
        }

        public bool BeginEdit()
        {
            return grid.BeginEdit();
        }

        /// <summary>Focus given to the grid goes on to its rows and cells.</summary>
        protected override void OnGotKeyboardFocus(KeyboardFocusChangedEventArgs e)
        {
            base.OnGotKeyboardFocus(e);
            if (e.NewFocus == this) grid.Focus();
        }

        private void OnItemsSourceChanged(IEnumerable source)
        {
            Items.SetSource(source);
            if (AutoGenerateColumns && (Columns.Count == 0 || autoColumns))
            {
                GenerateColumns(source);
            }
            RaiseDataLoaded();
        }

        private void GenerateColumns(IEnumerable source)
        {
            Type itemType = null;
            if (source != null)
            {
                Type sequence = source.GetType().GetInterfaces().FirstOrDefault(i => i.IsGenericType && i.GetGenericTypeDefinition() == typeof(IEnumerable<>));
                itemType = sequence != null ? sequence.GetGenericArguments()[0] : null;
                object first = source.Cast<object>().FirstOrDefault();
                if ((itemType == null || itemType == typeof(object)) && first != null) itemType = first.GetType();
            }
            Columns.Clear();
            if (itemType == null) return;
            foreach (PropertyInfo property in itemType.GetProperties(BindingFlags.Public | BindingFlags.Instance).Where(p => p.GetIndexParameters().Length == 0))
            {
                Columns.Add(new GridViewDataColumn { Header = property.Name, DataMemberBinding = new Binding(property.Name), IsReadOnly = !property.CanWrite });
            }
            autoColumns = true;
        }

        private void RaiseDataLoaded()
        {
            Dispatcher.BeginInvoke(DispatcherPriority.Loaded, new Action(() =>
            {
                if (DataLoaded != null) DataLoaded(this, EventArgs.Empty);
            }));
        }

        private void ColumnsChanged(object sender, NotifyCollectionChangedEventArgs e)
        {
            autoColumns = false;
            grid.Columns.Clear();
            foreach (GridViewColumn column in Columns)
            {
                grid.Columns.Add(column.DataColumn);
            }
        }

        private bool syncingSelection;

        private void OnSelectedItemChanged(object item)
        {
            if (syncingSelection) return;
            syncingSelection = true;
            grid.SelectedItem = item;
            syncingSelection = false;
        }

        private void InnerSelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (e.OriginalSource != grid) return;
            e.Handled = true;
            if (!syncingSelection)
            {
                syncingSelection = true;
                SelectedItem = grid.SelectedItem;
                syncingSelection = false;
            }
        }

        private void InnerCellEditEnding(object sender, DataGridCellEditEndingEventArgs e)
        {
            // The value is written to the item after this event; CellEditEnded tells of the edit once it is.
            Dispatcher.BeginInvoke(DispatcherPriority.Background, new Action(() =>
            {
                if (CellEditEnded != null) CellEditEnded(this, new GridViewCellEditEndedEventArgs());
            }));
        }

        protected override int VisualChildrenCount
        {
            get { return 1; }
        }

        protected override Visual GetVisualChild(int index)
        {
            return grid;
        }

        protected override IEnumerator LogicalChildren
        {
            get { return new object[] { grid }.GetEnumerator(); }
        }

        protected override Size MeasureOverride(Size constraint)
        {
            grid.Measure(constraint);
            return grid.DesiredSize;
        }

        protected override Size ArrangeOverride(Size arrangeBounds)
        {
            grid.Arrange(new Rect(arrangeBounds));
            return arrangeBounds;
        }

        /// <summary>The hosted DataGrid: makes GridViewRows and asks the grid's keyboard provider before handling a key.</summary>
        private class GridViewDataGrid : DataGrid
        {
            private readonly GridViewDataControl owner;

            public GridViewDataGrid(GridViewDataControl owner)
            {
                this.owner = owner;
            }

            protected override DependencyObject GetContainerForItemOverride()
            {
                return new GridViewRow();
            }

            protected override bool IsItemItsOwnContainerOverride(object item)
            {
                return item is GridViewRow;
            }

            protected override void OnKeyDown(KeyEventArgs e)
            {
                DefaultKeyboardCommandProvider provider = owner.KeyboardCommandProvider;
                if (provider != null)
                {
                    // The custom provider is only asked whether it drops a key's default commands.
                    // The commands it gives are never run, and the DataGrid's own key handling
                    // does the work, whereas Telerik's grid executes the provider's commands. For
                    // example, a provider that gives nothing for Return makes this grid skip
                    // Return, while one that adds commands for other keys changes nothing.
                    bool byDefault = new DefaultKeyboardCommandProvider(owner).ProvideCommandsForKey(e.Key).Any();
                    if (byDefault && !provider.ProvideCommandsForKey(e.Key).Any())
                    {
                        // The provider took this key's commands away: leave the key to the grid's owner.
                        return;
                    }
                }
                base.OnKeyDown(e);
            }
        }
    }
}
