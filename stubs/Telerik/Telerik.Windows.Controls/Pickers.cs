// Stand-in for Telerik.Windows.Controls.Input (Telerik UI for WPF): RadComboBox and the date pickers, on the WPF
// ComboBox and DatePicker; their text is typed into a RadWatermarkTextBox (an editable combo box's into a PickerTextBox).
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Data;
using System.Windows.Input;
using System.Windows.Media;

namespace Telerik.Windows.Controls
{
    /// <summary>
    /// Builds Telerik-style pickers from WPF parts. RadComboBox replaces its template with one
    /// built in code, whose text box is a PickerTextBox, whenever IsEditable is set, and it can
    /// draw its border in the highlight colour. RadDateTimePicker joins a text box, a toggle button
    /// and a popup calendar: it reads the typed text on Enter or when focus is lost, and it raises
    /// SelectionChanged on each change of SelectedDate.
    /// </summary>
    public class RadWatermarkTextBox : TextBox
    {
    }

    public class PickerTextBox : RadWatermarkTextBox
    {
    }

    public class RadComboBoxItem : ComboBoxItem
    {
    }

    public class RadComboBox : System.Windows.Controls.ComboBox
    {
        public static readonly DependencyProperty IsHighlightedProperty =
            DependencyProperty.Register("IsHighlighted", typeof(bool), typeof(RadComboBox), new PropertyMetadata(false, (d, e) => ((RadComboBox)d).OnIsHighlightedChanged((bool)e.NewValue)));

        private static ControlTemplate editableTemplate;
        private Brush borderBeforeHighlight;

        static RadComboBox()
        {
            IsEditableProperty.OverrideMetadata(typeof(RadComboBox), new FrameworkPropertyMetadata(false, (d, e) => ((RadComboBox)d).UpdateTemplate()));
        }

        /// <summary>Draws the box's border in the highlight colour while set.</summary>
        public bool IsHighlighted
        {
            get { return (bool)GetValue(IsHighlightedProperty); }
            set { SetValue(IsHighlightedProperty, value); }
        }

        /// <summary>Whether typed text selects the item it matches.</summary>
        public bool CanAutocompleteSelectItems
        {
            get { return IsTextSearchEnabled; }
            set { IsTextSearchEnabled = value; }
        }

        /// <summary>Opens the drop-down when the box gets the keyboard focus.</summary>
        public bool OpenDropDownOnFocus { get; set; }

        protected override void OnGotKeyboardFocus(KeyboardFocusChangedEventArgs e)
        {
            base.OnGotKeyboardFocus(e);
            if (OpenDropDownOnFocus && !IsDropDownOpen) IsDropDownOpen = true;
        }

        private void OnIsHighlightedChanged(bool highlighted)
        {
            if (highlighted)
            {
                borderBeforeHighlight = BorderBrush;
                BorderBrush = SystemColors.HighlightBrush;
            }
            else
            {
                BorderBrush = borderBeforeHighlight;
            }
        }

        /// <summary>An editable box types into a PickerTextBox; a plain one keeps the theme's look.</summary>
        private void UpdateTemplate()
        {
            if (IsEditable)
            {
                Template = EditableTemplate;
            }
            else
            {
                ClearValue(TemplateProperty);
            }
        }

        private static ControlTemplate EditableTemplate
        {
            get
            {
                if (editableTemplate != null) return editableTemplate;
                var root = new FrameworkElementFactory(typeof(Grid));
                var text = new FrameworkElementFactory(typeof(ColumnDefinition));
                var button = new FrameworkElementFactory(typeof(ColumnDefinition));
                button.SetValue(ColumnDefinition.WidthProperty, GridLength.Auto);
                root.AppendChild(text);
                root.AppendChild(button);

                var box = new FrameworkElementFactory(typeof(PickerTextBox), "PART_EditableTextBox");
                box.SetValue(Control.BorderBrushProperty, new TemplateBindingExtension(Control.BorderBrushProperty));
                box.SetValue(Control.BackgroundProperty, new TemplateBindingExtension(Control.BackgroundProperty));
                box.SetValue(Control.PaddingProperty, new TemplateBindingExtension(Control.PaddingProperty));
                box.SetBinding(TextBoxBase.IsReadOnlyProperty, new Binding("IsReadOnly") { RelativeSource = RelativeSource.TemplatedParent });
                root.AppendChild(box);

                var toggle = new FrameworkElementFactory(typeof(ToggleButton));
                toggle.SetValue(Grid.ColumnProperty, 1);
                toggle.SetValue(FrameworkElement.MinWidthProperty, 18.0);
                toggle.SetValue(UIElement.FocusableProperty, false);
                toggle.SetValue(ContentControl.ContentProperty, "\u25BE");
                toggle.SetBinding(ToggleButton.IsCheckedProperty, new Binding("IsDropDownOpen") { RelativeSource = RelativeSource.TemplatedParent, Mode = BindingMode.TwoWay });
                root.AppendChild(toggle);

                var popup = new FrameworkElementFactory(typeof(Popup), "PART_Popup");
                popup.SetValue(Grid.ColumnSpanProperty, 2);
                popup.SetValue(Popup.PlacementProperty, PlacementMode.Bottom);
                popup.SetValue(Popup.AllowsTransparencyProperty, true);
                popup.SetValue(Popup.FocusableProperty, false);
                popup.SetBinding(Popup.IsOpenProperty, new Binding("IsDropDownOpen") { RelativeSource = RelativeSource.TemplatedParent });
                var border = new FrameworkElementFactory(typeof(Border));
                border.SetValue(Border.BackgroundProperty, SystemColors.WindowBrush);
                border.SetValue(Border.BorderBrushProperty, SystemColors.ActiveBorderBrush);
                border.SetValue(Border.BorderThicknessProperty, new Thickness(1));
                border.SetBinding(FrameworkElement.MinWidthProperty, new Binding("ActualWidth") { RelativeSource = RelativeSource.TemplatedParent });
                border.SetBinding(FrameworkElement.MaxHeightProperty, new Binding("MaxDropDownHeight") { RelativeSource = RelativeSource.TemplatedParent });
                var scroll = new FrameworkElementFactory(typeof(ScrollViewer));
                scroll.AppendChild(new FrameworkElementFactory(typeof(ItemsPresenter)));
                border.AppendChild(scroll);
                popup.AppendChild(border);
                root.AppendChild(popup);

                editableTemplate = new ControlTemplate(typeof(RadComboBox)) { VisualTree = root };
                editableTemplate.Seal();
                return editableTemplate;
            }
        }
    }

    /// <summary>
    /// A date picker: the date is typed into a RadWatermarkTextBox (read when the box loses focus
    /// or Enter is pressed) or picked on a calendar that drops down. Changes are reported as
    /// SelectionChanged.
    /// </summary>
    public class RadDateTimePicker : Control
    {
        public static readonly DependencyProperty SelectedDateProperty =
            DependencyProperty.Register("SelectedDate", typeof(DateTime?), typeof(RadDateTimePicker), new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, (d, e) => ((RadDateTimePicker)d).OnSelectedDateChanged((DateTime?)e.OldValue, (DateTime?)e.NewValue)));

        public static readonly DependencyProperty DisplayDateProperty =
            DependencyProperty.Register("DisplayDate", typeof(DateTime), typeof(RadDateTimePicker), new FrameworkPropertyMetadata(DateTime.Today, (d, e) => ((RadDateTimePicker)d).calendar.DisplayDate = (DateTime)e.NewValue));

        public static readonly RoutedEvent SelectionChangedEvent =
            EventManager.RegisterRoutedEvent("SelectionChanged", RoutingStrategy.Bubble, typeof(SelectionChangedEventHandler), typeof(RadDateTimePicker));

        private readonly Grid root = new Grid();
        private readonly RadWatermarkTextBox textBox = new RadWatermarkTextBox();
        private readonly ToggleButton button = new ToggleButton { Content = "\u25BE", MinWidth = 20, Focusable = false };
        private readonly Popup popup = new Popup { Placement = PlacementMode.Bottom, StaysOpen = false };
        private readonly System.Windows.Controls.Calendar calendar = new System.Windows.Controls.Calendar();
        private bool isReadOnly;

        public RadDateTimePicker()
        {
            root.ColumnDefinitions.Add(new ColumnDefinition());
            root.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Auto });
            Grid.SetColumn(button, 1);
            root.Children.Add(textBox);
            root.Children.Add(button);
            popup.Child = calendar;
            popup.PlacementTarget = this;
            root.Children.Add(popup);
            AddVisualChild(root);

            textBox.KeyDown += (s, e) =>
            {
                if (e.Key == Key.Enter) ReadText();
            };
            textBox.LostKeyboardFocus += (s, e) => ReadText();
            button.Checked += (s, e) =>
            {
                calendar.SelectedDate = SelectedDate;
                calendar.DisplayDate = SelectedDate ?? DisplayDate;
                popup.IsOpen = true;
            };
            popup.Closed += (s, e) => button.IsChecked = false;
            calendar.SelectedDatesChanged += (s, e) =>
            {
                if (!popup.IsOpen) return;
                SelectedDate = calendar.SelectedDate;
                popup.IsOpen = false;
                textBox.Focus();
            };
        }

        public event SelectionChangedEventHandler SelectionChanged
        {
            add { AddHandler(SelectionChangedEvent, value); }
            remove { RemoveHandler(SelectionChangedEvent, value); }
        }

        public DateTime? SelectedDate
        {
            get { return (DateTime?)GetValue(SelectedDateProperty); }
            set { SetValue(SelectedDateProperty, value); }
        }

        public DateTime? SelectedValue
        {
            get { return SelectedDate; }
            set { SelectedDate = value; }
        }

        public DateTime DisplayDate
        {
            get { return (DateTime)GetValue(DisplayDateProperty); }
            set { SetValue(DisplayDateProperty, value); }
        }

        /// <summary>The text in the box; setting it reads it as a date.</summary>
        public string DateTimeText
        {
            get { return textBox.Text; }
            set
            {
                textBox.Text = value;
                ReadText();
            }
        }

        public bool IsReadOnly
        {
            get { return isReadOnly; }
            set
            {
                isReadOnly = value;
                textBox.IsReadOnly = value;
                button.IsEnabled = !value;
            }
        }

        /// <summary>Reads the typed text: empty clears the date, a date sets it, anything else is put back.</summary>
        private void ReadText()
        {
            string text = textBox.Text == null ? string.Empty : textBox.Text.Trim();
            DateTime parsed;
            if (text.Length == 0)
            {
                SelectedDate = null;
            }
            else if (DateTime.TryParse(text, System.Globalization.CultureInfo.CurrentCulture, System.Globalization.DateTimeStyles.AllowWhiteSpaces, out parsed))
            {
                SelectedDate = parsed;
            }
            ShowDate();
        }

        private void ShowDate()
        {
            // Only the short date is shown, so any time of day in SelectedDate is never displayed,
            // whereas Telerik's RadDateTimePicker by default shows and edits the time as well.
            textBox.Text = SelectedDate.HasValue ? SelectedDate.Value.ToString("d", System.Globalization.CultureInfo.CurrentCulture) : string.Empty;
        }

        private void OnSelectedDateChanged(DateTime? oldDate, DateTime? newDate)
        {
            ShowDate();
            if (newDate.HasValue) DisplayDate = newDate.Value;
            var removed = oldDate.HasValue ? new object[] { oldDate.Value } : new object[0];
            var added = newDate.HasValue ? new object[] { newDate.Value } : new object[0];
            RaiseEvent(new SelectionChangedEventArgs(SelectionChangedEvent, removed, added));
        }

        protected override void OnGotKeyboardFocus(KeyboardFocusChangedEventArgs e)
        {
            base.OnGotKeyboardFocus(e);
            if (e.NewFocus == this) textBox.Focus();
        }

        protected override int VisualChildrenCount
        {
            get { return 1; }
        }

        protected override Visual GetVisualChild(int index)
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

    public class RadDatePicker : RadDateTimePicker
    {
    }
}
