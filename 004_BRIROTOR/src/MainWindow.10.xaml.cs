#region USINGS
using System.Windows;
#endregion USINGS

namespace BRIROTOR
{
    public partial class MainWindow : Window
    {
    }
}
