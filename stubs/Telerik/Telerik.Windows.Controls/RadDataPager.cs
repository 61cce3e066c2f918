// Stand-in for Telerik.Windows.Controls.Data (Telerik UI for WPF): RadDataPager, which pages the DataItemCollection it is given.
using System;
using System.Windows;
using System.Windows.Controls;
using Telerik.Windows.Data;

namespace Telerik.Windows.Controls
{
    /// <summary>
    /// Pages its Source: sets the source's PageSize and moves it between pages with
    /// first/previous/next/last buttons and a page text.
    /// </summary>
    public class RadDataPager : ContentControl
    {
        public static readonly DependencyProperty SourceProperty =
            DependencyProperty.Register("Source", typeof(object), typeof(RadDataPager), new PropertyMetadata(null, (d, e) => ((RadDataPager)d).OnSourceChanged()));

        public static readonly DependencyProperty PageSizeProperty =
            DependencyProperty.Register("PageSize", typeof(int), typeof(RadDataPager), new PropertyMetadata(0, (d, e) => ((RadDataPager)d).OnSourceChanged()));

        private readonly TextBlock pageText = new TextBlock { VerticalAlignment = VerticalAlignment.Center, Margin = new Thickness(6, 0, 6, 0) };

        public RadDataPager()
        {
            var panel = new StackPanel { Orientation = Orientation.Horizontal };
            panel.Children.Add(PagerButton("|<", () => MoveToPage(0)));
            panel.Children.Add(PagerButton("<", () => MoveToPage(PageIndex - 1)));
            panel.Children.Add(pageText);
            panel.Children.Add(PagerButton(">", () => MoveToPage(PageIndex + 1)));
            panel.Children.Add(PagerButton(">|", () => MoveToPage(PageCount - 1)));
            Content = panel;
        }

        private static Button PagerButton(string text, Action action)
        {
            var button = new Button { Content = text, MinWidth = 24, Margin = new Thickness(1, 0, 1, 0) };
            button.Click += (s, e) => action();
            return button;
        }

        public object Source
        {
            get { return GetValue(SourceProperty); }
            set { SetValue(SourceProperty, value); }
        }

        public int PageSize
        {
            get { return (int)GetValue(PageSizeProperty); }
            set { SetValue(PageSizeProperty, value); }
        }

        public PagerDisplayModes DisplayMode { get; set; }

        private DataItemCollection Items
        {
            get { return Source as DataItemCollection; }
        }

        private int PageIndex
        {
            get { return Items != null ? Items.PageIndex : 0; }
        }

        public int PageCount
        {
            get { return Items != null ? Items.PageCount : 0; }
        }

        private void MoveToPage(int index)
        {
            if (Items == null || index < 0 || index >= PageCount) return;
            Items.MoveToPage(index);
            UpdateText();
        }

        private void OnSourceChanged()
        {
            if (Items != null)
            {
                Items.PageSize = PageSize;
                Items.CollectionChanged -= ItemsChanged;
                Items.CollectionChanged += ItemsChanged;
            }
            UpdateText();
        }

        private void ItemsChanged(object sender, System.Collections.Specialized.NotifyCollectionChangedEventArgs e)
        {
            UpdateText();
        }

        private void UpdateText()
        {
            pageText.Text = string.Format("Page {0} of {1}", PageCount == 0 ? 0 : PageIndex + 1, PageCount);
        }
    }
}
