/*
 * Adds an empty partial part to the Certificate page class and declares SpecialGrade, a plain
 * class that carries a single settable string value.
 */
namespace BRIROTOR
{
    using System.Data.Objects;
    using System.Windows;
    using System.Windows.Controls;
    using Microsoft.Win32;
    using System.Windows.Automation;
    using System.Windows.Automation.Peers;
    using System.Windows.Automation.Provider;
    using System.Windows.Ink;
    using POCO_Entities;
    using System.Windows.Threading;
    using Telerik.Windows.Controls;
    using FeeCalculation;

    /// <summary>
    /// Interaction logic for Certificate.xaml
    /// </summary>
  
    public partial class Certificate : Page
    {
    }

    public class SpecialGrade
    {
        /// <summary>
        /// Starts as null until assigned, and any string is accepted because the setter does no
        /// checking.
        /// </summary>
        public string MyValue { get; set; }
    }
}
