// Stand-in for Telerik.Windows.Controls.GridView (Telerik UI for WPF): grid rows, cells and the keyboard command provider.
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace Telerik.Windows.Controls
{
    public class RadRowItem : DataGridRow
    {
    }
}

namespace Telerik.Windows.Controls.GridView
{
    /// <summary>A grid row; its Cells are the GridViewCells its columns made for its item.</summary>
    public class GridViewRow : RadRowItem
    {
        public IList<GridViewCell> Cells
        {
            get
            {
                return this.ChildrenOfType<GridViewCell>()
                    .Where(c => c.ParentOfType<GridViewRow>() == this)
                    .OrderBy(c => c.Column != null ? c.Column.DisplayIndex : 0)
                    .ToList();
            }
        }
    }

    /// <summary>The row a grid shows for adding an item; this grid adds items from code only, so it shows none.</summary>
    public class GridViewNewRow : RadRowItem
    {
    }

    /// <summary>A grid cell: holds the element its column made (the CellTemplate's content or the value's text).</summary>
    public class GridViewCell : ContentControl
    {
        internal GridViewCell(GridViewColumn column, FrameworkElement element)
        {
            Column = column;
            Content = element;
            HorizontalContentAlignment = HorizontalAlignment.Stretch;
            VerticalContentAlignment = VerticalAlignment.Center;
        }

        public GridViewColumn Column { get; private set; }

        /// <summary>Whether the cell shows its editor.</summary>
        public bool IsInEditMode
        {
            get
            {
                DataGridCell cell = this.ParentOfType<DataGridCell>();
                return cell != null && cell.IsEditing;
            }
        }

        /// <summary>Writes the edited value to the item and leaves edit mode.</summary>
        public bool CommitEdit()
        {
            DataGrid grid = this.ParentOfType<DataGrid>();
            return grid != null && grid.CommitEdit(DataGridEditingUnit.Cell, true);
        }
    }

    /// <summary>
    /// Tells which commands the grid runs for Tab (move to the next or previous cell) and Return
    /// (commit the edit, move down); the hosted DataGrid handles the other keys. A key the grid's
    /// provider gives no commands for, though this one does, is left to the grid's owner.
    /// </summary>
    public class DefaultKeyboardCommandProvider
    {
        private static readonly RoutedUICommand MoveNext = new RoutedUICommand("MoveNext", "MoveNext", typeof(DefaultKeyboardCommandProvider));
        private static readonly RoutedUICommand MovePrevious = new RoutedUICommand("MovePrevious", "MovePrevious", typeof(DefaultKeyboardCommandProvider));
        private static readonly RoutedUICommand CommitEdit = new RoutedUICommand("CommitEdit", "CommitEdit", typeof(DefaultKeyboardCommandProvider));
        private static readonly RoutedUICommand MoveDown = new RoutedUICommand("MoveDown", "MoveDown", typeof(DefaultKeyboardCommandProvider));

        /// <summary>The commands do not depend on the grid, so it is not kept.</summary>
        public DefaultKeyboardCommandProvider(GridViewDataControl grid)
        {
        }

        public virtual IEnumerable<ICommand> ProvideCommandsForKey(Key key)
        {
            var commands = new List<ICommand>();
            if (key == Key.Tab)
            {
                commands.Add(Keyboard.Modifiers == ModifierKeys.Shift ? MovePrevious : MoveNext);
            }
            else if (key == Key.Return)
            {
                commands.Add(CommitEdit);
                commands.Add(MoveDown);
            }
            return commands;
        }
    }
}
