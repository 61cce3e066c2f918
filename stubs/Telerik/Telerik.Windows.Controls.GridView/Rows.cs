// Stand-in for Telerik.Windows.Controls.GridView (Telerik UI for WPF): grid rows, cells and keyboard command providers.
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
    public class GridViewRowItem : RadRowItem
    {
        public GridViewDataControl GridViewDataControl
        {
            get { return this.ParentOfType<GridViewDataControl>(); }
        }
    }

    /// <summary>A grid row; its Cells are the GridViewCells its columns made for its item.</summary>
    public class GridViewRow : GridViewRowItem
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
    public class GridViewNewRow : GridViewRowItem
    {
    }

    public class GridViewCellBase : ContentControl
    {
    }

    /// <summary>A grid cell: holds the element its column made (the CellTemplate's content or the value's text).</summary>
    public class GridViewCell : GridViewCellBase
    {
        public GridViewCell()
        {
        }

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

        public GridViewRow ParentRow
        {
            get { return this.ParentOfType<GridViewRow>(); }
        }

        public object Value
        {
            get
            {
                var bound = Column as GridViewBoundColumnBase;
                return bound != null && ParentRow != null ? bound.GetValueForItem(ParentRow.Item) : null;
            }
        }
    }

    public interface IKeyboardCommandProvider
    {
        IEnumerable<ICommand> ProvideCommandsForKey(Key key);
    }

    public static class RadGridViewCommands
    {
        public static readonly RoutedUICommand MoveNext = new RoutedUICommand("MoveNext", "MoveNext", typeof(RadGridViewCommands));
        public static readonly RoutedUICommand MovePrevious = new RoutedUICommand("MovePrevious", "MovePrevious", typeof(RadGridViewCommands));
        public static readonly RoutedUICommand MoveUp = new RoutedUICommand("MoveUp", "MoveUp", typeof(RadGridViewCommands));
        public static readonly RoutedUICommand MoveDown = new RoutedUICommand("MoveDown", "MoveDown", typeof(RadGridViewCommands));
        public static readonly RoutedUICommand MoveLeft = new RoutedUICommand("MoveLeft", "MoveLeft", typeof(RadGridViewCommands));
        public static readonly RoutedUICommand MoveRight = new RoutedUICommand("MoveRight", "MoveRight", typeof(RadGridViewCommands));
        public static readonly RoutedUICommand BeginEdit = new RoutedUICommand("BeginEdit", "BeginEdit", typeof(RadGridViewCommands));
        public static readonly RoutedUICommand CommitEdit = new RoutedUICommand("CommitEdit", "CommitEdit", typeof(RadGridViewCommands));
        public static readonly RoutedUICommand CancelRowEdit = new RoutedUICommand("CancelRowEdit", "CancelRowEdit", typeof(RadGridViewCommands));
    }

    /// <summary>
    /// Tells which commands a key runs in the grid. The grid does its own handling of a key only
    /// while its provider gives commands for it; a key given none is left to the grid's owner.
    /// </summary>
    public class DefaultKeyboardCommandProvider : IKeyboardCommandProvider
    {
        public DefaultKeyboardCommandProvider(GridViewDataControl grid)
        {
            Grid = grid;
        }

        protected GridViewDataControl Grid { get; private set; }

        public virtual IEnumerable<ICommand> ProvideCommandsForKey(Key key)
        {
            var commands = new List<ICommand>();
            switch (key)
            {
                case Key.Tab:
                    commands.Add(Keyboard.Modifiers == ModifierKeys.Shift ? RadGridViewCommands.MovePrevious : RadGridViewCommands.MoveNext);
                    break;
                case Key.Return:
                    commands.Add(RadGridViewCommands.CommitEdit);
                    commands.Add(RadGridViewCommands.MoveDown);
                    break;
                case Key.Up:
                    commands.Add(RadGridViewCommands.MoveUp);
                    break;
                case Key.Down:
                    commands.Add(RadGridViewCommands.MoveDown);
                    break;
                case Key.Left:
                    commands.Add(RadGridViewCommands.MoveLeft);
                    break;
                case Key.Right:
                    commands.Add(RadGridViewCommands.MoveRight);
                    break;
                case Key.F2:
                    commands.Add(RadGridViewCommands.BeginEdit);
                    break;
                case Key.Escape:
                    commands.Add(RadGridViewCommands.CancelRowEdit);
                    break;
            }
            return commands;
        }
    }
}
