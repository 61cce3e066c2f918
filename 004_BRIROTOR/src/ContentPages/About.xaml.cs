/*
 * Code-behind for an About page that only loads its XAML layout.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media.Animation;


namespace BRIROTOR.ContentPages
{
    public partial class About : Page
    {
        public About()
        {
            InitializeComponent();
        }
    }
}
