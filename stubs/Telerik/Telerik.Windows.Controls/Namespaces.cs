// Stand-in for Telerik.Windows.Controls (Telerik UI for WPF): namespaces the program imports and uses nothing from
// (besides the calendar's date-changed arguments).
using System.Windows;

namespace Telerik.Windows.Controls.Navigation { internal static class NamespaceMarker { } }
namespace Telerik.Windows.Controls.Data { internal static class NamespaceMarker { } }
namespace Telerik.Windows.Controls.Data.Validation { internal static class NamespaceMarker { } }
namespace Telerik.Windows.Controls.Data.PropertyGrid { internal static class NamespaceMarker { } }
namespace Telerik.Windows.Controls.Input { internal static class NamespaceMarker { } }
namespace Telerik.Windows.Controls.TreeView { internal static class NamespaceMarker { } }
namespace Telerik.Windows.Controls.ComboBox { internal static class NamespaceMarker { } }
namespace Telerik.Windows.Controls.Chromes { internal static class NamespaceMarker { } }
namespace Telerik.Windows.Media.Imaging { internal static class NamespaceMarker { } }

namespace Telerik.Windows.Controls.Calendar
{
    /// <summary>The program only names this type in a handler it wires to nothing.</summary>
    public class CalendarDateChangedEventArgs : RoutedEventArgs
    {
    }
}
