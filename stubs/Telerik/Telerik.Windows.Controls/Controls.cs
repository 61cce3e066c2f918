// Stand-in for Telerik.Windows.Controls (Telerik UI for WPF, with its Input and Navigation assemblies):
// buttons, combo boxes, pickers, menus, tree view, outlook bar, progress and busy indicators on the WPF controls they resemble.
using System;
using System.Collections;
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

    public class RadComboBox : System.Windows.Controls.ComboBox
    {
    }

    public class RadComboBoxItem : ComboBoxItem
    {
    }

    public class RadWatermarkTextBox : TextBox
    {
        public object WatermarkContent { get; set; }
    }

    public class PickerTextBox : RadWatermarkTextBox
    {
    }

    /// <summary>A date picker that also reports its changes as SelectionChanged.</summary>
    public class RadDateTimePicker : DatePicker
    {
        public static readonly RoutedEvent SelectionChangedEvent =
            EventManager.RegisterRoutedEvent("SelectionChanged", RoutingStrategy.Bubble, typeof(SelectionChangedEventHandler), typeof(RadDateTimePicker));

        public event SelectionChangedEventHandler SelectionChanged
        {
            add { AddHandler(SelectionChangedEvent, value); }
            remove { RemoveHandler(SelectionChangedEvent, value); }
        }

        public DateTime? SelectedValue
        {
            get { return SelectedDate; }
            set { SelectedDate = value; }
        }

        public string DateTimeText
        {
            get { return Text; }
            set { Text = value; }
        }

        public bool IsReadOnly
        {
            get { return !IsEnabled; }
            set { IsEnabled = !value; }
        }

        protected override void OnSelectedDateChanged(SelectionChangedEventArgs e)
        {
            base.OnSelectedDateChanged(e);
            RaiseEvent(new SelectionChangedEventArgs(SelectionChangedEvent, e.RemovedItems, e.AddedItems));
        }
    }

    public class RadDatePicker : RadDateTimePicker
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
            BusyContent = "Loading...";
            Template = null;
            AddVisualChild(root);
        }

        public bool IsBusy
        {
            get { return (bool)GetValue(IsBusyProperty); }
            set { SetValue(IsBusyProperty, value); }
        }

        public object BusyContent { get; set; }

        private void UpdateBusy()
        {
            message.Text = BusyContent == null ? string.Empty : BusyContent.ToString();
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

    public class RadTreeView : System.Windows.Controls.TreeView
    {
        public bool IsOptionElementsEnabled { get; set; }
    }

    public class RadTreeViewItem : TreeViewItem
    {
    }

    public class RadTabControl : TabControl
    {
        public RadTabControl()
        {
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

    public class RadTabItem : TabItem
    {
    }

    public class RadOutlookBar : RadTabControl
    {
        public RadOutlookBar()
        {
            TabStripPlacement = Dock.Bottom;
        }
    }

    public class RadOutlookBarItem : RadTabItem
    {
    }

    public enum PagerDisplayModes
    {
        None = 0,
        First = 1,
        Previous = 2,
        Numeric = 4,
        Next = 8,
        Last = 16,
        Text = 32,
        FirstLastNumeric = First | Numeric | Last,
        FirstLastPreviousNext = First | Previous | Next | Last,
        FirstLastPreviousNextNumeric = First | Previous | Numeric | Next | Last,
        FirstPreviousNext = First | Previous | Next,
        FirstPreviousNextNumeric = First | Previous | Numeric | Next,
        PreviousNext = Previous | Next,
        PreviousNextNumeric = Previous | Numeric | Next,
        All = First | Previous | Numeric | Next | Last | Text
    }
}
