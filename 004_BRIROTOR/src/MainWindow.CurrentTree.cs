#region USINGS
using System.Windows;
#endregion USINGS

namespace BRIROTOR
{
    public partial class MainWindow : Window
    {
        /// <summary>
        /// The inspection tree the proofing or printing bar shows; Refresh enables it again once
        /// the inspection list has been reloaded.
        /// </summary>
        internal Telerik.Windows.Controls.RadTreeView radTreeView
        {
            get { return currentTree; }
        }
    }
}
