// Stand-in for Telerik.Windows.Controls (Telerik UI for WPF, with its Navigation assembly): buttons, slider, progress
// and busy indicators, menus, tree view, tab item and outlook bar, on the WPF controls they resemble.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Data;
using System.Windows.Markup;

[assembly: XmlnsDefinition("http://schemas.telerik.com/2008/xaml/presentation", "Telerik.Windows.Controls")]
[assembly: XmlnsDefinition("http://schemas.telerik.com/2008/xaml/presentation", "Telerik.Windows.Controls.Navigation")]
[assembly: XmlnsDefinition("http://schemas.telerik.com/2008/xaml/presentation", "Telerik.Windows.Controls.Data")]
[assembly: XmlnsPrefix("http://schemas.telerik.com/2008/xaml/presentation", "telerik")]

namespace Telerik.Windows.Controls
{
    public class RadButton : Button
    {
    }

    public class RadSlider : Slider
    {
    }

    public class RadProgressBar : ProgressBar
    {
    }

    /// <summary>Shows a busy message over its content while IsBusy is set.</summary>
    public class RadBusyIndicator : ContentControl
    {
        public static readonly DependencyProperty IsBusyProperty =
            DependencyProperty.Register("IsBusy", typeof(bool), typeof(RadBusyIndicator), new PropertyMetadata(false, (d, e) => ((RadBusyIndicator)d).UpdateBusy()));

        private readonly Grid root = new Grid();
        private readonly ContentPresenter presenter = new ContentPresenter();
        private readonly Border overlay = new Border { Visibility = Visibility.Collapsed };
        private readonly TextBlock message = new TextBlock { HorizontalAlignment = HorizontalAlignment.Center, VerticalAlignment = VerticalAlignment.Center };

        public RadBusyIndicator()
        {
            overlay.Background = new System.Windows.Media.SolidColorBrush(System.Windows.Media.Color.FromArgb(0x80, 0xFF, 0xFF, 0xFF));
            overlay.Child = message;
            root.Children.Add(presenter);
            root.Children.Add(overlay);
            presenter.SetBinding(ContentPresenter.ContentProperty, new Binding("Content") { Source = this });
            Template = null;
            AddVisualChild(root);
        }

        public bool IsBusy
        {
            get { return (bool)GetValue(IsBusyProperty); }
            set { SetValue(IsBusyProperty, value); }
        }

        private void UpdateBusy()
        {
            // The message is always this fixed text; Telerik's indicator shows its BusyContent,
            // which callers can set.
            message.Text = "Loading...";
            // The overlay appears as soon as IsBusy turns on; Telerik's indicator first waits for
            // its DisplayAfter delay.
            overlay.Visibility = IsBusy ? Visibility.Visible : Visibility.Collapsed;
        }

        protected override int VisualChildrenCount
        {
            get { return 1; }
        }

        protected override System.Windows.Media.Visual GetVisualChild(int index)
        {
            return root;
        }

        protected override Size MeasureOverride(Size constraint)
        {
            root.Measure(constraint);
            return root.DesiredSize;
        }

        protected override Size ArrangeOverride(Size arrangeBounds)
        {
            root.Arrange(new Rect(arrangeBounds));
            return arrangeBounds;
        }
    }

    public class RadMenu : Menu
    {
    }

    /// <summary>A menu item whose Click hands on RadRoutedEventArgs.</summary>
    public class RadMenuItem : MenuItem
    {
        public RadMenuItem()
        {
            base.Click += (s, e) =>
            {
                if (Click != null && e.OriginalSource == this) Click(this, new RadRoutedEventArgs(e.RoutedEvent, this));
            };
        }

        public new event RadRoutedEventHandler Click;
    }

    /// <summary>
    /// A tree view whose items can show check boxes (IsOptionElementsEnabled); items are found by
    /// their path of headers.
    /// </summary>
    public class RadTreeView : System.Windows.Controls.TreeView
    {
        public bool IsOptionElementsEnabled { get; set; }

        /// <summary>The checked items, as they stand in the Items of the tree and its items.</summary>
        public IList<object> CheckedItems
        {
            get { return AllItems(Items).Where(i => ContainerFromItemRecursive(i) != null && ContainerFromItemRecursive(i).IsChecked == true).ToList(); }
        }

        private IEnumerable<object> AllItems(ItemCollection items)
        {
            foreach (object item in items)
            {
                yield return item;
                var container = item as ItemsControl;
                if (container != null)
                {
                    foreach (object inner in AllItems(container.Items)) yield return inner;
                }
            }
        }

        /// <summary>The item's RadTreeViewItem anywhere in the tree, or null.</summary>
        public RadTreeViewItem ContainerFromItemRecursive(object item)
        {
            var own = item as RadTreeViewItem;
            if (own != null) return own;
            return Find(this, item);
        }

        private static RadTreeViewItem Find(ItemsControl parent, object item)
        {
            var direct = parent.ItemContainerGenerator.ContainerFromItem(item) as RadTreeViewItem;
            if (direct != null) return direct;
            foreach (object child in parent.Items)
            {
                var container = parent.ItemContainerGenerator.ContainerFromItem(child) as ItemsControl ?? child as ItemsControl;
                if (container == null) continue;
                RadTreeViewItem found = Find(container, item);
                if (found != null) return found;
            }
            return null;
        }

        /// <summary>The item reached by following headers, separated by separator, from the root.</summary>
        public RadTreeViewItem GetItemByPath(string path, string separator)
        {
            if (string.IsNullOrEmpty(path)) return null;
            ItemsControl level = this;
            RadTreeViewItem found = null;
            foreach (string header in path.Split(new[] { separator }, StringSplitOptions.None))
            {
                found = null;
                foreach (object child in level.Items)
                {
                    var container = child as RadTreeViewItem ?? level.ItemContainerGenerator.ContainerFromItem(child) as RadTreeViewItem;
                    if (container != null && container.Header != null && container.Header.ToString() == header)
                    {
                        found = container;
                        break;
                    }
                }
                if (found == null) return null;
                level = found;
            }
            return found;
        }
    }

    /// <summary>A tree item with a check box (shown while its tree enables option elements).</summary>
    public class RadTreeViewItem : TreeViewItem
    {
        public static readonly DependencyProperty IsCheckedProperty =
            DependencyProperty.Register("IsChecked", typeof(bool?), typeof(RadTreeViewItem), new FrameworkPropertyMetadata(false, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, (d, e) => ((RadTreeViewItem)d).OnIsCheckedChanged((bool?)e.NewValue)));

        public RadTreeViewItem()
        {
            base.Selected += (s, e) =>
            {
                if (e.OriginalSource == this && Selected != null) Selected(this, new RadRoutedEventArgs(e.RoutedEvent, this));
            };
            Loaded += (s, e) => ShowCheckBox();
        }

        public event EventHandler<RadRoutedEventArgs> Checked;
        public new event EventHandler<RadRoutedEventArgs> Selected;

        public bool? IsChecked
        {
            get { return (bool?)GetValue(IsCheckedProperty); }
            set { SetValue(IsCheckedProperty, value); }
        }

        private RadTreeViewItem ParentItem
        {
            get { return ItemsControl.ItemsControlFromItemContainer(this) as RadTreeViewItem ?? Parent as RadTreeViewItem; }
        }

        public bool IsRootItem
        {
            get { return ParentItem == null; }
        }

        /// <summary>The headers from the root to this item, joined by backslashes.</summary>
        public string FullPath
        {
            get
            {
                var headers = new List<string>();
                for (RadTreeViewItem item = this; item != null; item = item.ParentItem)
                {
                    headers.Insert(0, item.Header != null ? item.Header.ToString() : string.Empty);
                }
                // Always joins the headers with a backslash; Telerik's FullPath uses the tree's
                // PathSeparator, which only defaults to a backslash.
                return string.Join("\\", headers);
            }
        }

        private void OnIsCheckedChanged(bool? isChecked)
        {
            if (isChecked == true && Checked != null) Checked(this, new RadRoutedEventArgs(null, this));
        }

        private void ShowCheckBox()
        {
            RadTreeView tree = this.ParentOfType<RadTreeView>();
            // Items with a HeaderTemplate get no check box here, since the box is added through
            // the header template; in Telerik the check box is part of the item's own template,
            // whatever its header template.
            if (tree == null || !tree.IsOptionElementsEnabled || HeaderTemplate != null) return;
            var panel = new FrameworkElementFactory(typeof(StackPanel));
            panel.SetValue(StackPanel.OrientationProperty, Orientation.Horizontal);
            var box = new FrameworkElementFactory(typeof(CheckBox));
            box.SetValue(FrameworkElement.VerticalAlignmentProperty, VerticalAlignment.Center);
            box.SetValue(FrameworkElement.MarginProperty, new Thickness(0, 0, 4, 0));
            box.SetBinding(ToggleButton.IsCheckedProperty, new Binding("IsChecked") { RelativeSource = new RelativeSource(RelativeSourceMode.FindAncestor, typeof(RadTreeViewItem), 1), Mode = BindingMode.TwoWay });
            panel.AppendChild(box);
            var content = new FrameworkElementFactory(typeof(ContentPresenter));
            content.SetBinding(ContentPresenter.ContentProperty, new Binding());
            panel.AppendChild(content);
            HeaderTemplate = new DataTemplate { VisualTree = panel };
        }
    }

    public class RadTabItem : TabItem
    {
    }

    public class RadOutlookBar : TabControl
    {
        public RadOutlookBar()
        {
            TabStripPlacement = Dock.Bottom;
            base.SelectionChanged += (s, e) =>
            {
                if (e.OriginalSource == this && SelectionChanged != null)
                {
                    SelectionChanged(this, new RadSelectionChangedEventArgs(e.RoutedEvent, e.RemovedItems, e.AddedItems));
                }
            };
        }

        public new event RadSelectionChangedEventHandler SelectionChanged;
    }

    public class RadOutlookBarItem : RadTabItem
    {
    }

    /// <summary>Which parts the pager shows; this pager always shows all of them.</summary>
    public enum PagerDisplayModes
    {
        All
    }
}
