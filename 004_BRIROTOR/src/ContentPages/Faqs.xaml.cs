using System.Windows.Controls;

namespace BRIROTOR.ContentPages
{
    /// <summary>
    /// Interaction logic for Help.xaml
    /// </summary>
    public partial class Help : Page
    {
        #region Constructor
        /// <summary>
        /// Named elements such as TitleBanner exist only after InitializeComponent loads the
        /// Help.xaml layout.
        /// </summary>
        public Help()
        {
            // initialize the controls
            this.InitializeComponent();
        }
        #endregion
    }
}
