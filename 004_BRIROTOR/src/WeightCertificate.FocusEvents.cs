/*
 * Focus, key and click handlers for the weight certificate page keep its pan ticket, customer,
 * location, service point and inspector fields consistent with the lists cached in App.myGlobals
 * and with the server. Leaving the pan ticket box asks the WCF client for an earlier inspection
 * with that number, and then either opens the match for editing, sends an imported ticket to
 * proofing, warns about a duplicate or shows an inline note. The duplicate popup's Correct button
 * looks up every inspection with the ticket number, lets the user pick one from a grid when there
 * are several, and reopens a printed one in "correct" mode. Popups are RadWindows that borrow page
 * elements as their content and drop them again when closed. Fields such as previousSearchText,
 * configLocationId and the previous*Search strings carry state from one handler call to the next.
 */
using System;
using System.IO.Ports;
using System.Windows;
using System.Windows.Input;
using System.Data;
using System.Collections.Generic;
using System.Windows.Controls;
using Telerik.Windows.Controls;
using Telerik.Windows.Controls.GridView;
using System.Windows.Documents;
using System.Linq;
using System.Windows.Controls.Primitives;
using System.Threading;

using POCO_Entities;
using System.Windows.Interop;

namespace BRIROTOR
	{
	public partial class WeightCertificate : Page
		{
		#region Focus Events
		/// <summary>
		/// Checks an entered pan ticket number against the server and picks one outcome: open the
		/// match for editing, go to proofing for an imported ticket, show the duplicate popup, or
		/// show an inline note. An empty box skips the check.
		/// </summary>
		private void PanTicketNum_LostFocus(object sender, RoutedEventArgs e)
			{
			if (PanTicketNum.Text == "")
				{
				return;
				}
			Inspection mostRecent = new Inspection();
			try
				{
                // Spins until the main window's upload finishes saving, so the lookup runs only
                // after any save in progress has completed.
                while(App.myGlobals.BRIROTORMainWindow.uploadData.tryingToSave)
                    {
                    
                    }
                // Returns the most recent inspection for this company and ticket number in the
                // "weight" context, or null when there is none.
                mostRecent = App.WCFClient.CheckInspectionPanTixs(App.myGlobals.currentCompanyConfig.InspectionCompany.InspectionCompanyId, PanTicketNum.Text, "weight", App.myGlobals.session.ActiveSessionId);
                }
			catch (Exception exception)
				{
				exception.ToString();
				// Any failure of the lookup is treated as a lost connection: the user is warned,
				// the data entry panel is re-enabled and the frame goes back to the Home page.
				RadWindow.Alert(new DialogParameters()
				{
				 Content = "Network connection was lost -- this Pan Ticket Number may already exist.",
				 Owner = App.myGlobals.BRIROTORMainWindow,
				 DialogStartupLocation = WindowStartupLocation.CenterOwner
				});
				App.myGlobals.BRIROTORMainWindow.DataEntryPanel.IsEnabled = true;
				App.myGlobals.BRIROTORMainWindow.ContentFrame.Source = new Uri("/ContentPages/Home.xaml", UriKind.Relative);
				return;
				}
			//When the returned mostRecent Inspection is not null and is not of the same page it's on...
			// returns the inspection if there's a match and it's not the class of inspection we're trying to reinspect.
			// for example, if you are in weight and it finds a line grade, we want to find it
			if (mostRecent != null && mostRecent.InspectionId != App.myGlobals.currentWeightInspection.InspectionId)
				{

				// Because && binds tighter than ||, this branch runs when the found certificate is
				// none of the five listed types, or when it is "Unofficial Stowage".
				if (mostRecent.CertificateTypeServiceType.SelectedCertificate != "Class X Weights (Official)" && mostRecent.CertificateTypeServiceType.SelectedCertificate != "Class Y Weights (Official)" && mostRecent.CertificateTypeServiceType.SelectedCertificate != "Commodity Weights (AMA Official)" && mostRecent.CertificateTypeServiceType.SelectedCertificate != "Classified Weights 1 and 2 (Unofficial)" && mostRecent.CertificateTypeServiceType.SelectedCertificate != "Stowage Exam (Official)" || mostRecent.CertificateTypeServiceType.SelectedCertificate == "Unofficial Stowage")
					{
					DateTime? originalStartTime = null;
					DateTime? originalEndTime = null;
					// The current page's weigh master, start time and end time are saved before
					// the global inspection is replaced, so they can be copied onto the found
					// record.
					string originalWeighMaster = App.myGlobals.currentWeightInspection.WeighMaster;

                        if (App.myGlobals.currentWeightInspection != null)
                        {
                            originalStartTime = App.myGlobals.currentWeightInspection.StartDateTime;
                            originalEndTime = App.myGlobals.currentWeightInspection.EndDateTime;
                        }
                            // From here on, the found inspection is the page's global current
                            // weight inspection.
                            App.myGlobals.currentWeightInspection = mostRecent;
                            // The certificate type is reset to the type this page is working with,
                            // taken from the cached list by its name in certType.
                            mostRecent.CertificateTypeServiceType = App.myGlobals.certificateTypeList.Where(x => x.SelectedCertificate == certType).SingleOrDefault();
                            // Skipped when isF12Pressed is set.
                            if (!this.isF12Pressed)
                                {
                                // Fills in the inspector, sample method and abbreviation objects
                                // by matching the found record's IDs against the cached lists.
                                mostRecent.Inspector = App.myGlobals.inspectorList.Where(x => x.InspectorId == mostRecent.InspectorId).FirstOrDefault();
                                mostRecent.CompanyCarrierSampleMethod = App.myGlobals.companyCarrierSampleMethodList.Where(x => x.CompanyCarrierSampleMethodId == mostRecent.CompanyCarrierSampleMethodId).FirstOrDefault();
                                mostRecent.ACCAbbreviation = App.myGlobals.accAbbreviationList.Where(x => x.ACCAbbreviationId == mostRecent.ACCAbbreviationId).FirstOrDefault();
                                if (App.myGlobals.currentWeightInspection != null)
                                    {
                                    mostRecent.StartDateTime = originalStartTime;
                                    mostRecent.EndDateTime = originalEndTime;
                                    mostRecent.WeighMaster = originalWeighMaster;
                                    }
                                // A ticket whose purpose is already "Corrected" is not opened; the
                                // user is told to correct the original weight certificate instead.
                                if (mostRecent.PurposeCode == "Corrected")
                                    {
                                    RadWindow.Alert(new DialogParameters()
                                    {
                                    Content = "The graded ticket you chose has been corrected.\r\nPlease correct the original weight certificate.",
                                    Owner = App.myGlobals.BRIROTORMainWindow,
                                    DialogStartupLocation = WindowStartupLocation.CenterOwner
                                    });
                                    // Sets the focus back on PanTicketNum once the dialog has been shown
                                    ThreadPool.QueueUserWorkItem(delegate
                                        {
                                        // Waits about 700 ms on a pool thread, then calls Focus
                                        // through the control's Dispatcher, because the control
                                        // may only be touched on the UI thread.
                                        Thread.Sleep(700);
                                        PanTicketNum.Dispatcher.Invoke(new Action(() =>
                                        {
                                 PanTicketNum.Focus();
                            }));

                            });
						return;
						}
					// Clears the certificate date, result-sent log links, notification and
					// certificate number, so the reused record opens in edit mode without the
					// earlier certificate's identity.
					mostRecent.DateOfCertificate = null;
					mostRecent.ResultSentLogId = null;
					mostRecent.ConsigneeResultSentLogId = null;
                    mostRecent.CertificateNotificationId = null;
					mostRecent.CertificateNumber = null;
					// Opens a new page in "edit" mode; the final argument is true here and false
					// on the correct path further down.
					mainWindow.ContentFrame.Navigate(new WeightCertificate(mostRecent, "edit", mainWindow, null, false, null, true));
					return;
					}
				}
				else if (mostRecent != null)
				{
                    //Tell the user if the Pan Ticket Number was marked as imported (Grade only)
                    if (mostRecent.IsImported == true && mostRecent.IsReProcessed == false)
                        {
                        // Keeps the imported inspection in a field so importClosed can use it once
                        // the user answers the confirm dialog.
                        importedInspection = mostRecent;
                        DialogParameters dialog = new DialogParameters();
                        dialog.Content = "This ticket has been imported from GIP1. \r\n To ensure the integrity of the cert it will need to be edited and saved in proofing. \r\n Click OK to go to the proofing screen.";
                        dialog.Owner = App.myGlobals.BRIROTORMainWindow;
                        dialog.DialogStartupLocation = WindowStartupLocation.CenterOwner;
                        dialog.Closed += importClosed;
                        RadWindow.Confirm(dialog);
                        return;
                        }

					// Checks whether the existing entry is less than 60 days old. For example, an
					// entry made 30 days ago is later than now minus 60 days, so it counts as
					// recent. A null DateOfEntry makes the comparison false and goes to the else
					// branch.
					DateTime? startBackTime = mostRecent.DateOfEntry;
					DateTime endBackTime = DateTime.Now;
					DateTime startingDate = endBackTime.AddDays(-60);
                    if (startBackTime > startingDate)
						{
						// A recent ticket that is marked obsolete only gets an inline note; no
						// popup is shown.
						if (mostRecent.BoolObsolete == true)
							{
							PanTicketNumLabel.Content = "A certificate was entered with that same Pan Ticket Number on " + mostRecent.DateOfEntry.Value.ToString("d") + " and has since been Reinspected or Corrected.";
							PanTicketNumLabel.Visibility = Visibility.Visible;
							return;
							}
						if (!this.isF12Pressed)
							{
                            // Builds a 310 by 200 modal window centred on the main window and uses
                            // the page's Rad_RX_CX_Popup panel as its content.
                            rxcxPopup = new RadWindow
                            {
                                Header = "Duplicate Pan Ticket Alert",
                                Height = 200,
                                HorizontalAlignment = System.Windows.HorizontalAlignment.Center,
                                Margin = new Thickness(0),
                                VerticalAlignment = System.Windows.VerticalAlignment.Center,
                                Width = 310,
                                Owner = App.myGlobals.BRIROTORMainWindow,
                                WindowStartupLocation = WindowStartupLocation.CenterOwner,
                            };
							Rad_RX_CX_Popup.Visibility = Visibility.Visible;
							rxcxPopup.Closed += rxcxPopup_Closed;
							rxcxPopup.Content = Rad_RX_CX_Popup;
							rxcxPopup.ShowDialog();
							// Marks the LostFocus event as handled.
							e.Handled = true;
							return;
							}
						}
					else
						{
						// For an older entry the user only sees an inline note; string.Format
						// gives an empty date when DateOfEntry is null.
						PanTicketNumLabel.Content = "A certificate was entered with that same Pan Ticket Number on " + string.Format("{0:d}", mostRecent.DateOfEntry);
						PanTicketNumLabel.Visibility = Visibility.Visible;
						}
					}
				}
			}

		/// <summary>
		/// Takes the borrowed panel out of the closed window; a WPF element can have only one
		/// parent, so the panel can then be placed in the next popup.
		/// </summary>
		private void rxcxPopup_Closed(object sender, WindowClosedEventArgs e)
			{
			rxcxPopup.Content = null;
			}
        
        /// <summary>
        /// Puts focus back on the pan ticket box when a dialog this is attached to closes.
        /// </summary>
        private void myFocus(object sender, WindowClosedEventArgs e)
            {
            PanTicketNum.Focus();
            }

		/// <summary>
		/// Keeps the service date no more than one day ahead. For example, a date three days ahead
		/// triggers the alert and is replaced with the time exactly 24 hours from now.
		/// </summary>
		private void DateOfService_Alert(object sender, SelectionChangedEventArgs e)
			{
			if (App.myGlobals.currentWeightInspection.DateOfService > (DateTime.Now.AddDays(1)))
				{
				RadWindow.Alert(new DialogParameters()
				{
				 Content = "You have entered a date that is more than one day in the future",
				 Owner = App.myGlobals.BRIROTORMainWindow,
				 DialogStartupLocation = WindowStartupLocation.CenterOwner
				});
				App.myGlobals.currentWeightInspection.DateOfService = DateTime.Now.AddDays(1);
				}
			}

		/// <summary>
		/// When a company is chosen while the location box has text but no selection, the same
		/// customer item is also chosen as the location, and its value is kept in configLocationId.
		/// </summary>
		private void companyList_LostFocus(object sender, RoutedEventArgs e)
            {
            previousSearchText = companyList.Text;
            if (companyList.SelectedItem != null)
                {
                if (locationList.SelectedItem == null && locationList.Text != "")
                    {
                    // If the item is not found in the location list's current source, the source
                    // is reloaded from the full customer list, sorted by name, and the selection
                    // is tried again.
                    locationList.SelectedItem = companyList.SelectedItem;
                    if(locationList.SelectedItem == null)
                        {
                        locationList.ItemsSource = App.myGlobals.customerList.OrderBy(x => x.Name);
                        locationList.SelectedItem = companyList.SelectedItem;
                        }
                    // Runs the location handler straight away so the location text is set at once;
                    // the synthetic event args have no OriginalSource, so that handler skips its
                    // TextBox step.
                    locationList_LostFocus(this, new RoutedEventArgs());
                    configLocationId = locationList.SelectedValue.ToString();
                    }
                // Swaps any typed partial text for the chosen company's full name and records it
                // as the latest search text.
                CustomerConfig newSelectedCompany = (CustomerConfig)companyList.SelectedItem;
				if (newSelectedCompany != null)
					{
					companyList.Text = newSelectedCompany.Name;
					}
                previousSearchText = companyList.Text;
            }
        }

		/// <summary>
		/// Makes the location combo show the selected customer's Location text. It first uses the
		/// selected item, and falls back to the ID held in configLocationId.
		/// </summary>
		private void locationList_LostFocus(object sender, RoutedEventArgs e)
            {
            if (e.OriginalSource is TextBox)
                {
                TextBox stTxtbox = (TextBox)e.OriginalSource;
				if (stTxtbox != null)
					{
                    previousSearchText2 = stTxtbox.Text;
					}
                }
            try
                {
                // Turns off autocomplete selection and open-on-focus for the company list before
                // the location is fixed up.
                companyList.CanAutocompleteSelectItems = false;
                companyList.OpenDropDownOnFocus = false;
                if (locationList.SelectedItem != null || configLocationId != "")
                    {
                    // Nothing is selected but an ID was stored: the item is selected again by that
                    // ID, and the stored ID is cleared so it is used only once.
                    if(locationList.SelectedItem == null && configLocationId != "")
                        {
                        locationList.SelectedValue = configLocationId;
                        // Looks the customer up by the integer form of SelectedValue, so
                        // SelectedValue must hold a CustomerConfigId.
                        CustomerConfig newSelectedLocation = App.myGlobals.customerList.Where(x => x.CustomerConfigId == Convert.ToInt32(locationList.SelectedValue)).FirstOrDefault();
                        string searchText = newSelectedLocation.Location;
                        locationList.SelectedItem = newSelectedLocation;
                        locationList.Text = searchText;
                        searchText = "";
                        configLocationId = "";
                        }
                    else if (locationList.SelectedItem != null)
                        {
                        // Finds the selected customer again by its ID and, if it is found,
                        // replaces the text with its Location.
                        CustomerConfig newSelectedLocation = App.myGlobals.customerList.Where(x => x.CustomerConfigId == Convert.ToInt32(locationList.SelectedValue)).FirstOrDefault();
                        if (newSelectedLocation != null)
                            {
                            string searchText = newSelectedLocation.Location;
                            locationList.SelectedItem = newSelectedLocation;
                            locationList.Text = searchText;
                            searchText = "";
                            }
                        }
                    }
                }
            catch (Exception err)
                {
				// Any exception here is ignored, and the location text stays as it was.
				err.ToString();
                }
            }

		private void Identification_LostFocus(object sender, RoutedEventArgs e)
			{
			// Identification text is stored in upper case.
			Identification.Text = Identification.Text.ToUpper();
			}

		#endregion

        #region Telerik Event Handlers - Arrow Keys
        /// <summary>
        /// Inside the fee grid, Tab acts as Down Arrow and Shift+Tab acts as Up Arrow. A synthetic
        /// key event is sent through the InputManager and the original Tab is marked handled, so
        /// focus moves between rows instead of leaving the grid.
        /// </summary>
        private void FeeGrid_KeyDown(object sender, KeyEventArgs e)
			{
			if (e.IsDown)
				{
				if (e.Key == Key.Tab && (Keyboard.Modifiers & ModifierKeys.Shift) == ModifierKeys.Shift)
					{
					KeyEventArgs e2 = new KeyEventArgs(Keyboard.PrimaryDevice, Keyboard.PrimaryDevice.ActiveSource, 0, Key.Up);
					e2.RoutedEvent = Keyboard.KeyDownEvent;
					InputManager.Current.ProcessInput(e2);
					e.Handled = true;
					}
				if (e.Key == Key.Tab && (Keyboard.Modifiers & ModifierKeys.Shift) != ModifierKeys.Shift)
					{
					KeyEventArgs e2 = new KeyEventArgs(Keyboard.PrimaryDevice, Keyboard.PrimaryDevice.ActiveSource, 0, Key.Down);
					e2.RoutedEvent = Keyboard.KeyDownEvent;
					InputManager.Current.ProcessInput(e2);
					e.Handled = true;
					}
				}
			}

		private void FeeGrid_GotFocus(object sender, RoutedEventArgs e)
			{
			}
		#endregion Telerik Event Handlers - Arrow Keys

		#region Dropdown List-Searchable Fields

		/// <summary>
		/// Filters the service point drop-down as the user types. An item matches when its name or
		/// city contains the typed text, ignoring case.
		/// </summary>
		private void servicePointList_KeyUp(object sender, KeyEventArgs e)
			{
			TextBox stTxtbox = e.OriginalSource as TextBox;
			if (stTxtbox != null)
				{
				string searchText = servicePointList.Text;
				// Filters only when the text is non-empty and differs from the last search, and
				// never for Up or Down, so moving through the list with the arrows keeps the
				// current filter.
				if (searchText != null && searchText.Length >= 1 && searchText != previousServicePointSearch && e.Key != Key.Down && e.Key != Key.Up)
					{
					try
					    {
                        var items = App.myGlobals.servicePointList.Where(x => (x.Name != null && x.Name.ToUpper().Contains(searchText.ToUpper()))
                                                         || (x.FullAddress.City != null && x.FullAddress.City.ToUpper().Contains(searchText.ToUpper())));

                        var query = (from x in items
                                     select x);
                        // Count() runs the lazy query inside the try, so a null FullAddress shows
                        // up here as the NullReferenceException that is caught below.
                        if (query.Count() != 0)
                            {
                            servicePointList.ItemsSource = query;
                            }
                        else
                            {
                            servicePointList.ItemsSource = (from x
                                                            in App.myGlobals.servicePointList
                                                            where (x.Name != null && x.Name.ToUpper().Contains(searchText.ToUpper()))
                                                            || (x.FullAddress.City != null && x.FullAddress.City.ToUpper().Contains(searchText.ToUpper()))
                                                            select x);
                            }
                        // Puts the typed text back and opens the drop-down, then moves the caret
                        // to the end with nothing selected, so the next keystroke adds to the
                        // text.
                        servicePointList.Text = searchText;
						servicePointList.IsDropDownOpen = true;
						stTxtbox.SelectionLength = 0;            //Move textCursor to the right, delete all selections
						stTxtbox.CaretIndex = searchText.Length; //Move textCursor to the right, delete all selections
						// Selects the whole text only if the drop-down did not stay open.
						if (!servicePointList.IsDropDownOpen)
							{
							stTxtbox.SelectAll();
							}
					    }
					catch (System.NullReferenceException er)
						{
						// If the filter fails, the drop-down is emptied and a warning is logged.
						servicePointList.ItemsSource = null;
						App.myGlobals.logger.LogWarning("Certificate.xaml.cs: " + er);
						}
					}
				// Saved after every key-up that came from the text box, so the next key-up can
				// tell whether the text changed.
				previousServicePointSearch = searchText;
				}
			else
				{
				// Reached when the key-up did not come from a TextBox.
				MessageBox.Show("Error keyup received but could not find the sender object.");
				App.myGlobals.logger.LogWarning("Certificate.xaml.cs: ServicePointListKeyUp(): Error: keyup received but could not find the sender object");
				}
			}
		#endregion Dropdown List-Searchable Fields

		#region Got Focus
		/// <summary>
		/// When any of these searchable combos gets focus, its text is selected so typing replaces
		/// it; the customer and location combos also open their drop-downs.
		/// </summary>
		private void inspectorList_GotFocus(object sender, RoutedEventArgs e)
			{
			if (e.OriginalSource is TextBox)
				{
				TextBox stTxtbox = (TextBox)e.OriginalSource;
				if (stTxtbox != null)
					{
					stTxtbox.SelectAll();
					}
				}
			}

		private void customerList_GotFocus(object sender, RoutedEventArgs e)
			{
			if (e.OriginalSource is TextBox)
				{
				TextBox stTxtbox = (TextBox)e.OriginalSource;
				if (stTxtbox != null)
					{
							companyList.IsDropDownOpen = true;
					
					stTxtbox.SelectAll();
					}
				}
			}

		private void servicepointList_GotFocus(object sender, RoutedEventArgs e)
			{
			if (e.OriginalSource is TextBox)
				{
				TextBox stTxtbox = (TextBox)e.OriginalSource;
				if (stTxtbox != null)
					{
					stTxtbox.SelectAll();
					}
				}
			}

		private void locationList_GotFocus(object sender, RoutedEventArgs e)
			{
			if (e.OriginalSource is TextBox)
				{
				TextBox stTxtbox = (TextBox)e.OriginalSource;
				if (stTxtbox != null)
					{
					stTxtbox.SelectAll();
					locationList.IsDropDownOpen = true;
					}
				}
			}
		#endregion

		#region Lost Focus
		/// <summary>
		/// Saves the typed inspector text, replaces it with the selected inspector's full name, and
		/// sets inspectorBool.
		/// </summary>
		private void inspectorList_LostFocus(object sender, RoutedEventArgs e)
			{
			if (e.OriginalSource is TextBox)
				{
				TextBox stTxtbox = (TextBox)e.OriginalSource;
				if (stTxtbox != null)
					{
					previousInspectorSearch = stTxtbox.Text;
					}
				}
			if (inspectorList.SelectedItem != null)
				{
				inspectorList.Text = ((Inspector)inspectorList.SelectedItem).Name;
				}

			inspectorBool = true;
			}

		/// <summary>
		/// Saves the service point text so the next key-up does not filter the same text again.
		/// </summary>
		private void servicePointList_LostFocus(object sender, RoutedEventArgs e)
			{
			if (e.OriginalSource is TextBox)
				{
				TextBox stTxtbox = (TextBox)e.OriginalSource;
				if (stTxtbox != null)
					{
					previousServicePointSearch = stTxtbox.Text;
					}
				}
			}
		#endregion Lost Focus

		#region Buttons

		#region Rejected and Corrected
		/// <summary>
		/// Closes the duplicate alert and looks up every inspection with this pan ticket number for
		/// the company and the lower-cased certType. A printed one then reopens in "correct" mode.
		/// </summary>
		private void CorrectBtn_Click(object sender, RoutedEventArgs e)
			{
			rxcxPopup.Close();
			List<Inspection> ticketInspections = new List<Inspection>();
			try
				{
                ticketInspections = App.WCFClient.GetListOfInspectionsByPanTicket(PanTicketNum.Text, App.myGlobals.currentCompanyConfig.InspectionCompanyId, certType.ToLower(), App.myGlobals.session.ActiveSessionId);
				}
			catch
				{
				// If the lookup fails, the user is alerted and nothing is reopened.
				RadWindow.Alert(new DialogParameters()
				{
				 Content = "Network connection was lost -- this Pan Ticket Number could not be corrected.",
				 Owner = App.myGlobals.BRIROTORMainWindow,
				 DialogStartupLocation = WindowStartupLocation.CenterOwner
				});
				return;
				}

            // Inspections that come back without a certificate type get one filled in from the
            // cached list by ID.
            foreach(Inspection i in ticketInspections)
                {
                if(i.CertificateTypeServiceType == null)
                    {
                    i.CertificateTypeServiceType = App.myGlobals.certificateTypeList.Where(x => x.CertificateTypeServiceTypeId == i.CertificateTypeServiceTypeId).FirstOrDefault();
                    }
                }
			Inspection ins = null;
			// With several matches the user chooses one in the duplicate grid; a single match is
			// used directly, and no match leaves ins null so nothing happens.
			if (ticketInspections.Count > 1)
				{
                        duplicatePopup = new RadWindow
                        {
                        Header = "Duplicate Pan Ticket Numbers",
                        Height = 650,
                        HorizontalAlignment = System.Windows.HorizontalAlignment.Center,
                        Margin = new Thickness(10, 10, 320, -218),
                        VerticalAlignment = System.Windows.VerticalAlignment.Center,
                        Owner = App.myGlobals.BRIROTORMainWindow,
                        WindowStartupLocation = WindowStartupLocation.CenterOwner,
                        };
                        DuplicateGrid.ItemsSource = ticketInspections;
                        RadDuplicatePopup.Visibility = Visibility.Visible;
					    duplicatePopup.Content = RadDuplicatePopup;
					    duplicatePopup.Closed += duplicatePopup_Closed;
					    duplicatePopup.ShowDialog();
					    // Takes the inspection that the double-click handler stored when the user
					    // picked a row.
					    ins = selectedInspectionFromDuplicates;
				    }
				else
					{
					ins = ticketInspections.FirstOrDefault();
					}
			if(ins != null)
			    {
				// Only a printed certificate can be corrected; its certificate date, sent-log
				// links and notification are cleared before the correction page opens.
				if(ins.BoolPrinted.Value)
				    {
				    ins.DateOfCertificate = null;
				    ins.ResultSentLogId = null;
				    ins.ConsigneeResultSentLogId = null;
                    ins.CertificateNotificationId = null;
				    mainWindow.ContentFrame.Navigate(new WeightCertificate(ins, "correct", mainWindow, null, false, null, false));
				    }
				else
				    {
                    RadWindow.Alert(new DialogParameters()
                    {
                    Content = "This ticket has not been printed yet.",
                    Owner = App.myGlobals.BRIROTORMainWindow,
                    DialogStartupLocation = WindowStartupLocation.CenterOwner
                    });
				    }
			    }
			}
		/// <summary>
		/// Takes the duplicate panel out of the closed window so it can be hosted again next time.
		/// </summary>
		private void duplicatePopup_Closed(object sender, WindowClosedEventArgs e)
			{
            duplicatePopup.Content = null;
			}
        /// <summary>
        /// Finds the grid row that holds the double-clicked element and stores that row's
        /// inspection for CorrectBtn_Click, then closes the popup. Clicks outside a row do nothing.
        /// </summary>
        private void RadDuplicatePopup_MouseDoubleClick(object sender, System.Windows.Input.MouseButtonEventArgs e)
        {
            UIElement element = e.OriginalSource as UIElement;
            if (element != null)
            {
               GridViewRow gridRow = element.ParentOfType<GridViewRow>();
               if (gridRow != null && gridRow.Item != null)
                {
                    selectedInspectionFromDuplicates = (Inspection)gridRow.Item;
                    duplicatePopup.Close();
                }
            }
        }
		#endregion
		#endregion Buttons
		}
	}
