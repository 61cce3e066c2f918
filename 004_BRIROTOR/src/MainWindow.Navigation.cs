/*
 * Partial MainWindow code that finishes application startup and routes menu, ribbon and
 * outlook-bar actions to pages shown in ContentFrame. Pages are opened either by setting
 * ContentFrame.Source to a relative XAML Uri or by navigating to a page instance built with
 * constructor arguments. The DataEntryPanel's IsEnabled flag and the DataEntryCert and
 * WeightEntryCert fields together track whether a certificate page is open. certType_Click sets
 * that state, and OutlookBar_SelectionChanged reads it to close the open page before switching
 * sections. After the loading popup is closed, customer configs are loaded on a thread-pool
 * thread.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Threading;
using System.Windows;
using System.Windows.Controls;
using System.Data;
using System.ServiceModel;

using Telerik.Windows.Controls;
using Telerik.Windows.Data;

using POCO_Entities;
using WCFCommon;
using Telerik.Windows.Controls.Data;
using System.Printing;
using BRIROTOR.ContentPages;

namespace BRIROTOR
{
    /// <summary>
    /// Interaction logic for MainWindow.xaml
    /// </summary>
    public partial class MainWindow : Window
    {
        #region methods

        /// <summary>
        /// Runs once loading finishes; state is only used as the error text when globalIsError is
        /// set. Order matters: the popup is closed and cleared before the main window is shown, and
        /// the config load is queued last.
        /// </summary>
        private void HideLoadingPopup(object state)
        {
			App.myGlobals.logger.LogDebug("MainWindow.xaml.cs: HideLoadingPopup()");
            if (this.globalIsError)
            {
				// The alert is modal, so the error text stays on screen until dismissed; Shutdown
				// is requested only afterwards.
				App.myGlobals.logger.LogError("MainWindow.xaml.cs: HideLoadingPopup(): LoadingResources() had an error");
				RadWindow.Alert(
                    new DialogParameters
                    {
                        Content = "Error: " + state.ToString(),
                        DialogStartupLocation = WindowStartupLocation.CenterOwner
                    });
                Application.Current.Shutdown();
            }

            // Remove the loading popup
            App.myGlobals.LoadingPopup.closedEarly = false;
            // closedEarly is set to false before Close, so the flag already reads false while the
            // popup is closing.
            App.myGlobals.LoadingPopup.Close();
			// After this, UpdateLoadingMessage and UpdateProgressBar would hit a null
			// LoadingPopup, so they must not be called past this point.
			App.myGlobals.LoadingPopup = null;

			// Load Home page & User Information
	        App.myGlobals.BRIROTORMainWindow.ContentFrame.Source = new Uri("/ContentPages/Home.xaml", UriKind.Relative);
			// UserRights is applied after the Home page Source is set and before the window is
			// shown.
			UserRights();
			// Show GIP screen
			App.myGlobals.BRIROTORMainWindow.Show();
			App.myGlobals.BRIROTORMainWindow.Activate();

			// Load Customer Configs
			System.Threading.ThreadPool.QueueUserWorkItem(GetALLCustomerConfigs);
        }

        /// <summary>
        /// Requires App.myGlobals.LoadingPopup to be non-null; any message object is shown through
        /// its ToString.
        /// </summary>
        protected void UpdateLoadingMessage(object message)
        {
	        App.myGlobals.LoadingPopup.LoadingProgressMessage.Text = message.ToString();
        }

        protected void UpdateProgressBar(object message)
        {
	        // Unboxing cast: message must be a boxed int, so a double or long throws
	        // InvalidCastException.
	        var percentage = (int)message;
	        App.myGlobals.LoadingPopup.LoadingProgressBar.Value = percentage;
        }
		#endregion

		private void Certificate_Click(object sender, RoutedEventArgs e)
		{
			 ContentFrame.Source = new Uri("/ContentPages/Certificate.xaml", UriKind.Relative);
		}

		private void certType_Click(object sender, RoutedEventArgs e)
		{
			var obj = ((RadButton)sender);
			// The button's Name is prefixed with "tb" to find its label, so a button named X reads
			// TextBlock tbX. The label text is matched to SelectedCertificate, and FirstOrDefault
			// leaves newCert null when nothing matches.
			CertificateTypeServiceType newCert = App.myGlobals.certificateTypeList.Where<CertificateTypeServiceType>(c => c.SelectedCertificate == (((TextBlock)dataEntry.FindName("tb" + obj.Name)).Text)).FirstOrDefault();
			Inspection inspection = new Inspection();
			inspection.CertificateTypeServiceType = newCert;
			// The exact "Unofficial Stowage Exam" test must come first, because that text contains
			// "Stowage" and would otherwise open the weight page.
			if (((TextBlock)dataEntry.FindName("tb" + obj.Name)).Text == "Unofficial Stowage Exam")
			{
				DataEntryCert = new Certificate(inspection, "edit", this);
				// Exactly one of DataEntryCert and WeightEntryCert is left non-null.
				// OutlookBar_SelectionChanged relies on this to pick which page's Button_Close to
				// call.
				WeightEntryCert = null;
				ContentFrame.Navigate(DataEntryCert);
			}
			else if (((TextBlock)dataEntry.FindName("tb" + obj.Name)).Text.Contains("Weight") || ((TextBlock)dataEntry.FindName("tb" + obj.Name)).Text.Contains("Stowage"))
			{
				WeightEntryCert = new WeightCertificate(inspection, "edit", this, null, false, null, false);
				DataEntryCert = null;
				ContentFrame.Navigate(WeightEntryCert);
			}
			else
			{
				DataEntryCert = new Certificate(inspection, "edit", this);
				WeightEntryCert = null;
				ContentFrame.Navigate(DataEntryCert);
			}

			// A disabled but visible DataEntryPanel is the signal, read in
			// OutlookBar_SelectionChanged, that a certificate page is open.
			DataEntryPanel.IsEnabled = false;
		}

		private void Invoicing_Click(object sender, RoutedEventArgs e)
		{
			 ContentFrame.Source = new Uri("/ContentPages/Invoicing.xaml", UriKind.Relative);
		}

		private void Customer_Click(object sender, Telerik.Windows.RadRoutedEventArgs e)
		{
			CustomerConfig newCust = new CustomerConfig();
			ContentFrame.Navigate(new Customers(newCust));
		}

		private void Consignee_Click(object sender, Telerik.Windows.RadRoutedEventArgs e)
		{
			Consignee newCons = new Consignee();
			ContentFrame.Navigate(new Consignees(newCons));
		}

		private void Inspector_Click(object sender, Telerik.Windows.RadRoutedEventArgs e)
		{
			Inspector newInspector = new Inspector();
			ContentFrame.Navigate(new Inspectors(newInspector));			
		}

		private void Configuration_Click(object sender, Telerik.Windows.RadRoutedEventArgs e)
		{
			ContentFrame.Source = new Uri("/ContentPages/Configuration.xaml", UriKind.Relative);
			// List and configuration pages re-enable DataEntryPanel, which clears the
			// certificate-open signal.
			DataEntryPanel.IsEnabled = true;
		}

		private void CommissionCompany_Click(object sender, Telerik.Windows.RadRoutedEventArgs e)
		{
			 ContentFrame.Source = new Uri("/ContentPages/ChangeComissionCompany.xaml", UriKind.Relative);
			 DataEntryPanel.IsEnabled = true;
		}

		private void MaintainTables_Click(object sender, Telerik.Windows.RadRoutedEventArgs e)
		{
			 ContentFrame.Source = new Uri("/ContentPages/MaintainTables.xaml", UriKind.Relative);
		}

		private void UserRights_Click(object sender, Telerik.Windows.RadRoutedEventArgs e)
		{
			 ContentFrame.Source = new Uri("/ContentPages/UsersandRights.xaml", UriKind.Relative);
		}

		private void DailyActivity_Click(object sender, Telerik.Windows.RadRoutedEventArgs e)
		{
			 ContentFrame.Source = new Uri("/ContentPages/DailyActivity.xaml", UriKind.Relative);
		}

		private void CustomerList_Click(object sender, Telerik.Windows.RadRoutedEventArgs e)
		{
			 ContentFrame.Source = new Uri("/ContentPages/CustomerList.xaml", UriKind.Relative);
			 DataEntryPanel.IsEnabled = true;
		}

		private void ServicePointList_Click(object sender, Telerik.Windows.RadRoutedEventArgs e)
		{
			 ContentFrame.Source = new Uri("/ContentPages/ServicePointList.xaml", UriKind.Relative);
			 DataEntryPanel.IsEnabled = true;
		}

		private void RemarksList_Click(object sender, Telerik.Windows.RadRoutedEventArgs e)
		{
			 ContentFrame.Source = new Uri("/ContentPages/RemarksList.xaml", UriKind.Relative);
			 DataEntryPanel.IsEnabled = true;
		}

		private void ConsigneeList_Click(object sender, Telerik.Windows.RadRoutedEventArgs e)
		{
			 ContentFrame.Source = new Uri("/ContentPages/ConsigneeList.xaml", UriKind.Relative);
			 DataEntryPanel.IsEnabled = true;
		}

		private void InspectorList_Click(object sender, Telerik.Windows.RadRoutedEventArgs e)
		{
			 ContentFrame.Source = new Uri("/ContentPages/InspectorList.xaml", UriKind.Relative);
			 DataEntryPanel.IsEnabled = true;
		}

		private void EndofMonth_Click(object sender, Telerik.Windows.RadRoutedEventArgs e)
		{
			 ContentFrame.Source = new Uri("/ContentPages/EndofMonth.xaml", UriKind.Relative);
		}

		private void Send_Click(object sender, Telerik.Windows.RadRoutedEventArgs e)
		{
			 ContentFrame.Navigate(new SendEmailsandFaxes());
		}
		
		private void Resend_Click(object sender, Telerik.Windows.RadRoutedEventArgs e)
		{
			 ContentFrame.Source = new Uri("/ContentPages/ResendEmailsandFaxes.xaml", UriKind.Relative);
		}

		private void Shortcuts_Click(object sender, RoutedEventArgs e)
		{
			 ContentFrame.Navigate(new KeyboardShortcuts(true));
		}

		private void About_Click(object sender, Telerik.Windows.RadRoutedEventArgs e)
		{
			try
			{
				// Starts the link with the system's default handler; if that throws, Internet
				// Explorer is tried, and an alert is shown only if both fail.
				System.Diagnostics.Process.Start("http://vendor-site.example/contact.php");
			}
			catch
			{
				try
				{
					System.Diagnostics.Process.Start("IExplore.exe", "http://vendor-site.example/contact.php");
				}
				catch
				{
					RadWindow.Alert("Unable to launch Internet Browser. \r\n Please contact support if problem persists");
				}
			}
		}
		private void HelpTopics_Click(object sender, Telerik.Windows.RadRoutedEventArgs e)
		{
			try
			{
				System.Diagnostics.Process.Start("http://vendor-site.example/load/GIP2.0%20Help%20Doc.pdf");
			}
			catch
			{
				try
				{
					System.Diagnostics.Process.Start("IExplore.exe", "http://vendor-site.example/load/GIP2.0%20Help%20Doc.pdf");
				}
				catch
				{
					RadWindow.Alert("Unable to launch Internet Browser. \r\n Please contact support if problem persists");
				}
			}
		}

		private void Help_Click(object sender, Telerik.Windows.RadRoutedEventArgs e)
		{
			 ContentFrame.Source = new Uri("/ContentPages/Help.xaml", UriKind.Relative);
		}

		private void ViewScaleSlider_ValueChanged(object sender, RoutedPropertyChangedEventArgs<double> e)
		{
			var sld = ((RadSlider)sender);
			double i = sld.Value;
			// The slider value is a percentage. At 150 the label reads "150 %" and both scales
			// become 1.5; the int cast truncates 87.6 to "87 %".
			ViewScalePercentage.Text = ((int)i).ToString() + " %";
			ContentScaleTransform.ScaleX = (i /100);
			ContentScaleTransform.ScaleY = (i /100);
			// LayoutTransform makes the frame's layout use the scaled size, so surrounding scroll
			// and layout reflect the zoom.
			ContentFrame.LayoutTransform = ContentScaleTransform;
		}

		private void OutlookBar_SelectionChanged(object sender, RoutedEventArgs e)
		{
			// While isDataClicked is "Yes", the bar is forced back to index 0 and treated as "Data
			// Entry" whatever was clicked.
			string selected = radOutlookBar1.SelectedItem.ToString();
			if (isDataClicked=="Yes")
			{
				selected = "Data Entry";
				radOutlookBar1.SelectedIndex = 0;
			}
			else
			{
				int idx = selected.IndexOf(":");
				// The header is parsed from the item's ToString. For "Type Header: Proofing
				// Content: x", the text after the first colon is trimmed and cut before "
				// Content:", giving "Proofing". The string must contain " Content:" after that
				// colon, or Substring throws.
				selected = selected.Substring(idx + 1).Trim();
				selected = selected.Substring(0, selected.IndexOf(" Content:"));
			}

			// Choosing Proofing clears the printed tree; every other selection clears the proofed
			// tree.
			if (selected != "Proofing")
			{
				proofedRadTree.Items.Clear();
			}
			else if (selected != "Printing")
			{
				printedRadTree.Items.Clear();
			}
			switch (selected)
			{
				case "Proofing":
					// A disabled but visible DataEntryPanel means certificate-open state is set.
					// The non-null cert page is closed instead of navigating Home.
					if (!DataEntryPanel.IsEnabled && DataEntryPanel.Visibility == Visibility.Visible)
					{
						if (this.DataEntryCert != null)
						{
							this.DataEntryCert.Button_Close(sender, e);
						}
						else
						{
							// Reached only when DataEntryCert is null, so WeightEntryCert is
							// expected to be the open page.
							this.WeightEntryCert.Button_Close(sender, e);
						}
						this.currentTree = this.proofedRadTree;
						ProoforPrint_GotFocus(sender, e); ;
					}
					else
					{
						ContentFrame.Source = new Uri("/ContentPages/Home.xaml", UriKind.Relative);
						// currentTree tells ProoforPrint_GotFocus which tree to fill. It is set
						// in both branches before the list is filled.
						this.currentTree = this.proofedRadTree;
						ProoforPrint_GotFocus(sender, e);
					}

					break;

				case "Printing":
					if (!DataEntryPanel.IsEnabled && DataEntryPanel.Visibility == Visibility.Visible)
					{
						if (this.DataEntryCert != null)
						{
							this.DataEntryCert.Button_Close(sender, e);
						}
						else
						{
							this.WeightEntryCert.Button_Close(sender, e);
						}
						// currentTree is set before ProoforPrint_GotFocus so the printed tree is
						// the one it fills.
						this.currentTree = this.printedRadTree;
						ProoforPrint_GotFocus(sender, e);
					}
					else
					{
						ContentFrame.Source = new Uri("/ContentPages/Home.xaml", UriKind.Relative);
						this.currentTree = this.printedRadTree;
						ProoforPrint_GotFocus(sender, e);
					}

					break;

				case "Data Entry":
					// With isDataClicked set, the panel is shown but disabled, keeping the
					// certificate-open signal. Otherwise it is shown and enabled.
					if (isDataClicked == "Yes")
					{
						DataEntryPanel.Visibility = Visibility.Visible;
						DataEntryPanel.IsEnabled = false;
					}
					else
					{
						DataEntryPanel.IsEnabled = true;
						DataEntryPanel.Visibility = Visibility.Visible;
					}
					break;
				default:
					// Any other section closes an open certificate page the same way; only when
					// none is open does it navigate to Home.
					if (!DataEntryPanel.IsEnabled && DataEntryPanel.Visibility == Visibility.Visible)
					{
						if (this.DataEntryCert != null)
						{
							this.DataEntryCert.Button_Close(sender, e);
						}
						else
						{
							this.WeightEntryCert.Button_Close(sender, e);
						}
					}
					else
					{
						ContentFrame.Source = new Uri("/ContentPages/Home.xaml", UriKind.Relative);
					}
					break;
			}
		}

		/// <summary>
		/// Takes an object state so it fits callback signatures; the argument is not used.
		/// </summary>
		public void UpdateRefreshText(object state)
		{
			var obj = (radOutlookBar1.SelectedItem as RadOutlookBarItem);

			if (obj != null)
			{
				// currentTab keeps the previous name when the selected item is not a
				// RadOutlookBarItem.
				this.currentTab = obj.Name;
			}

			if (App.myGlobals.lastInspectionRefreshTime != null)
			{
				// lastInspectionRefreshTime is nullable; ToShortTimeString formats it with the
				// current culture's short time pattern.
				RefreshStatus.Text = "Last Refresh: " + App.myGlobals.lastInspectionRefreshTime.Value.ToShortTimeString();
			}
			else
			{
				RefreshStatus.Text = "Last Refresh: List Not Retrieved";
			}
		}
	}
}
