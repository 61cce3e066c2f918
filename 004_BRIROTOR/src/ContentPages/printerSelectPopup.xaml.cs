/*
 * Shows each installed printer's name in a grid and records the one the user double-clicks in
 * PrinterName, then closes the window. A caller reads PrinterName after the window closes. It
 * stays null if the window closes without a double-click on a row. When the window loads, the
 * title-bar system menu is removed.
 */
using System;
using System.Linq;
using System.Drawing.Printing;
using System.Runtime.InteropServices;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Interop;
using Telerik.Windows.Controls;
using Telerik.Windows.Controls.GridView;


namespace BRIROTOR.ContentPages
{
	/// <summary>
	/// Interaction logic for printerSelectPopup.xaml
	/// </summary>
	public partial class printerSelectPopup : Window
	{
		const int GWL_STYLE = -16;
		const int WS_SYSMENU = 0x00080000;

		[DllImport("user32.dll", SetLastError = true)]
		static extern int GetWindowLong(IntPtr hWnd, int nIndex);

		[DllImport("user32.dll")]
		static extern int SetWindowLong(IntPtr hWnd, int nIndex, int dwNewLong);

		public string PrinterName;

		public POCO_Entities.CommodityAnalyticalFactor caf;

		public printerSelectPopup()
		{
			InitializeComponent();

			// Projecting an empty sequence gives a List whose element type is the anonymous type,
			// so the printer entries can be added to it.
			var gridData =
				Enumerable.Empty<dynamic>()
					.Select(r => new
					{
						PrinterName = "",
					}).ToList();

			foreach (string printer in PrinterSettings.InstalledPrinters)
			{
				gridData.Add(new { PrinterName = printer });
			}

			radGridView.ItemsSource = gridData;
		}

		private void radGridView_MouseDoubleClick(object sender, MouseButtonEventArgs e)
		{
			var element = e.OriginalSource as UIElement;

			if (element != null)
			{
				// Walks up the visual tree from the clicked element; clicks outside a data row
				// find no row and are ignored.
				var row = element.ParentOfType<GridViewRow>();

				if (row != null && row.Item != null)
				{
					dynamic selectedItem = row.Item;

					PrinterName = selectedItem.PrinterName;

					this.Close();
				}
			}
		}
		private static T Cast<T>(T typeHolder, Object x)
		{
			return (T)x;
		}

		private void Window_Loaded(object sender, RoutedEventArgs e)
		{
			var hwnd = new WindowInteropHelper(this).Handle;
			// Clears only the WS_SYSMENU bit and keeps the other style bits, which removes the
			// system menu and close button.
			SetWindowLong(hwnd, GWL_STYLE, GetWindowLong(hwnd, GWL_STYLE) & ~WS_SYSMENU);
		}
	}
}
