/*
 * A WPF window whose constructor only builds its XAML-declared content.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Threading;

namespace BRIROTOR {
	public partial class popupLoading : Window {
		public bool closedEarly = false;
		public popupLoading() {
			InitializeComponent();

		}
	}
}
