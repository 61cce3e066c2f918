/*
 * Rebuilds the inspection tree for the active tab from the shared inspection list in
 * App.myGlobals. Each inspection becomes a node, grouped by customer and then by permit, and
 * coloured by certificate type. On the finished tab, each group is also split into Grades and
 * Weights folders. Selection, expansion and check state are carried across the rebuild by matching
 * node names and header text. The path of the last selected pending node is stored so
 * UpdateRadTreeFocus can focus that node again after layout.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Input;
using System.Windows.Media;
using Telerik.Windows;
using Telerik.Windows.Controls;
using BRIROTOR.ContentPages;
using System.Windows.Markup;
using System.Windows.Threading;
using POCO_Entities;
using System.Web;
using System.Diagnostics;

namespace BRIROTOR
{
    /// <summary>
    /// Interaction logic for MainWindow.xaml
    /// </summary>
    public partial class MainWindow : Window
    {
        /// <summary>
        /// Clears and refills either the pending or the finished tree, depending on currentTab. The
        /// state argument is cast to string, so it must be null or a string; "sendResults" also
        /// refreshes an open send page. Whatever happens, the finally block sets refreshMutex so
        /// the next refresh can run.
        /// </summary>
        public void UpdateRadTreeView(Object state)
        {
			Process proc = Process.GetCurrentProcess();
			// Integer division by 1024 twice turns bytes into whole megabytes, e.g. 157286400 →
			// 150.
			App.myGlobals.logger.LogStatus("UpdateRadTreeView - Current Memory: " + (proc.PrivateMemorySize64 / 1024 / 1024));
			try
			{
            string LastSelectedPath = "";

			List<Inspection> inspectionList = new List<Inspection>();

			List<Object> checkedList = new List<Object>();
			// Check state is read from the pending tree before any Clear below. Later, nodes in
			// either tree are checked again when their header text equals one of these items'
			// ToString().
			checkedList = proofedRadTree.CheckedItems.ToList<Object>();

			Telerik.Windows.Controls.RadTreeViewItem tempRadTreeItem = (Telerik.Windows.Controls.RadTreeViewItem)proofedRadTree.SelectedItem;
			string selectedOID = "";
			if (tempRadTreeItem != null)
			{
				// The Name of an inspection node is "id" plus its InspectionId (set further down),
				// so this remembers which inspection was selected, not which node object.
				selectedOID = tempRadTreeItem.Name;
			}

			Telerik.Windows.Controls.RadTreeViewItem tempRadTreeItem2 = (Telerik.Windows.Controls.RadTreeViewItem)printedRadTree.SelectedItem;
			string selectedOID2 = "";
			if (tempRadTreeItem2 != null)
			{
				selectedOID2 = tempRadTreeItem2.Name;
			}

			bool addWeights = false;

			// If currentTab matches neither group, no tree is cleared and the list stays empty.
			// The method then only resets the cursor, closes progress and releases the flag.
			switch (currentTab)
			{
				case ("Proofing"):
				case "proofingBar":
					proofedRadTree.Items.Clear();
					// The loop groups rows only by comparing each row with the previous one. This
					// sort keeps every customer's rows, and within them each permit's rows, next
					// to each other.
					inspectionList = App.myGlobals.inspectionList.Where(i => i.BoolProofed == false).OrderBy(i => i.CustomerConfig.CustomerId).ThenBy(i => i.CustomerConfig.Name).ThenBy(i => i.PermitNumber).ThenBy(i => i.PanTicketNumber).ThenByDescending(x => x.NetWeight).ToList<POCO_Entities.Inspection>();					
					break;

				case "Printing":
				case "printingBar":
					printedRadTree.Items.Clear();
					inspectionList = App.myGlobals.inspectionList.Where(i => i.BoolProofed == true).OrderBy(i => i.CustomerConfig.CustomerId).ThenBy(i => i.CustomerConfig.Name).ThenBy(i => i.PermitNumber).ThenBy(i => i.PanTicketNumber).ToList<POCO_Entities.Inspection>();					
					// Tells the loop to file items under Grades and Weights folders instead of
					// directly under the permit or customer.
					addWeights = true;
					break;
			}

			App.myGlobals.logger.LogStatus("MainWindow.xaml.cs: ProoforPrint_GotFocus: UpdateRadTreeView: build tree");
			CustomerConfig myCust = new CustomerConfig();
			// Both start as fresh objects, so the first row is compared against their default
			// values.
			Inspection prevInspection = new Inspection();
			if (inspectionList != null)
			{
				// These four hold the current customer, permit and folder nodes across iterations.
				// Later rows are added to whatever these point at.
				RadTreeViewItem newItem = new RadTreeViewItem();
				RadTreeViewItem myPermit = new RadTreeViewItem();
				RadTreeViewItem myGrade = new RadTreeViewItem();
				RadTreeViewItem myWeight = new RadTreeViewItem();

				var bc = new System.Windows.Media.BrushConverter();

				foreach (POCO_Entities.Inspection item in inspectionList)
				{										
					string selectedCert = item.CertificateTypeServiceType.SelectedCertificate;

					bool isWeight = false;
					bool isNewCust = false;
					bool isNewPermit = false;

					// Case-sensitive substring test, e.g. "Class X Weights (Official)" counts as a
					// weight certificate and "Official" does not.
					if (selectedCert.Contains("Weight"))
					{
						isWeight = true;
					}

					// A new customer node comes with its own fresh Grades and Weights folders, so
					// items never land in the previous customer's folders.
					if (myCust.CustomerId != item.CustomerConfig.CustomerId)
					{
						isNewCust = true;						

						newItem = new RadTreeViewItem();						

						myWeight = new RadTreeViewItem();
						myGrade = new RadTreeViewItem();

						myGrade.Header = "Grades";
						myGrade.ToolTip = "Grade Certificates";
						myGrade.Checked += new EventHandler<RadRoutedEventArgs>(checkItem);
						myGrade.Selected += new EventHandler<RadRoutedEventArgs>(checkItem);

						myWeight.Header = "Weights";
						myWeight.ToolTip = "Weight Certificates";
						myWeight.Checked += new EventHandler<RadRoutedEventArgs>(checkItem);
						myWeight.Selected += new EventHandler<RadRoutedEventArgs>(checkItem);

						// Get Full Customer Object
						myCust = item.CustomerConfig;
						if (myCust.Customer == null){
							// The full customer is fetched over WCF only when not already
							// attached. It is stored on the CustomerConfig, so other rows sharing
							// that object skip the call.
							myCust.Customer = App.WCFClient.getCustomer(myCust.CustomerId, App.myGlobals.session.ActiveSessionId);
						}

						// The count covers all of this customer's rows in the filtered list. A
						// customer with three rows and a certificate email gets the header "(E)
						// Name (3)".
						long custCount = inspectionList.Where(x => x.CustomerConfig.CustomerId == myCust.CustomerId).Count();
						if (!string.IsNullOrWhiteSpace(myCust.Customer.CertificateEmail))
						{
							newItem.Header = "(E) " + myCust.Name + " (" + custCount.ToString() + ")";
							newItem.ToolTip = "(E) " + myCust.Name + " (" + custCount.ToString() + ")";
						}
						else
						{
							newItem.Header = myCust.Name + " (" + custCount.ToString() + ")";
							newItem.ToolTip = myCust.Name + " (" + custCount.ToString() + ")";
						}

						newItem.Checked += new EventHandler<RadRoutedEventArgs>(checkItem);
						newItem.Selected += new EventHandler<RadRoutedEventArgs>(checkItem);

						// The header includes the count. A customer checked when it had 3 rows is
						// not re-checked once it has 4, because "Name (3)" no longer matches.
						foreach (object myObj in checkedList)
						{
							if (myObj.ToString().Equals(newItem.Header.ToString()))
							{
								newItem.IsChecked = true;
							}
						}

						// The pending tab names add the node to the pending tree; every other tab
						// name adds it to the finished tree.
						if (currentTab == "proofingBar" || currentTab == "Proofing")
						{
							proofedRadTree.Items.Add(newItem);
						}
						else
						{
							printedRadTree.Items.Add(newItem);
						}
					}

					// Create new Permit if different from previous row
					if (item.PermitNumber != prevInspection.PermitNumber && item.PermitNumber != null)
					{						
						myPermit = new RadTreeViewItem();
						prevInspection = item;

						myWeight = new RadTreeViewItem();
						myGrade = new RadTreeViewItem();

						myGrade.Header = "Grades";
						myGrade.ToolTip = "Grade Certificates";
						myGrade.Checked += new EventHandler<RadRoutedEventArgs>(checkItem);
						myGrade.Selected += new EventHandler<RadRoutedEventArgs>(checkItem);

						myWeight.Header = "Weights";
						myWeight.ToolTip = "Weight Certificates";
						myWeight.Checked += new EventHandler<RadRoutedEventArgs>(checkItem);
						myWeight.Selected += new EventHandler<RadRoutedEventArgs>(checkItem);

						isNewPermit = true;

						myPermit.Header = prevInspection.PermitNumber;
						myPermit.ToolTip = "Batch: " + prevInspection.PermitNumber;

						myPermit.Checked += new EventHandler<RadRoutedEventArgs>(checkItem);
						myPermit.Selected += new EventHandler<RadRoutedEventArgs>(checkItem);

						newItem.Items.Add(myPermit);
					}
					else if (item.PermitNumber == prevInspection.PermitNumber && item.PermitNumber != null && myCust.CustomerId != prevInspection.CustomerConfig.CustomerId)
					{
						// If the Cust is different, but the Permit is the Same, we need to still create the tree heiarchy
						myPermit = new RadTreeViewItem();
						myWeight = new RadTreeViewItem();
						myGrade = new RadTreeViewItem();

						myGrade.Header = "Grades";
						myGrade.ToolTip = "Grade Certificates";
						myGrade.Checked += new EventHandler<RadRoutedEventArgs>(checkItem);
						myGrade.Selected += new EventHandler<RadRoutedEventArgs>(checkItem);

						myWeight.Header = "Weights";
						myWeight.ToolTip = "Weight Certificates";
						myWeight.Checked += new EventHandler<RadRoutedEventArgs>(checkItem);
						myWeight.Selected += new EventHandler<RadRoutedEventArgs>(checkItem);

						prevInspection = item;

						isNewPermit = true;

						myPermit.Header = prevInspection.PermitNumber;
						myPermit.ToolTip = "Batch: " + prevInspection.PermitNumber;

						myPermit.Checked += new EventHandler<RadRoutedEventArgs>(checkItem);
						myPermit.Selected += new EventHandler<RadRoutedEventArgs>(checkItem);

						newItem.Items.Add(myPermit);
					}

					// Create new Item
					RadTreeViewItem myItem = new RadTreeViewItem();
					myItem.Name = "id" + item.InspectionId;
					myItem.Header = item.PanTicketNumber + " " + item.GradeText;
					myItem.ToolTip = item.PanTicketNumber + " " + item.GradeText;

					// Make nodes open
					if (myItem.Name == selectedOID)
					{
						if (item.PermitNumber != null)
						{
							newItem.IsExpanded = true;
							myPermit.IsExpanded = true;


							if (isWeight)
							{
								myWeight.IsExpanded = true;
							}
							else
							{
								myGrade.IsExpanded = true;
							}
							LastSelectedPath = LastSelectedPath + newItem.Header + "|" + myPermit.Header + "|";
						}
						else
						{
							newItem.IsExpanded = true;

							if (isWeight)
							{
								myWeight.IsExpanded = true;
							}
							else
							{
								myGrade.IsExpanded = true;
							}
							LastSelectedPath = LastSelectedPath + newItem.Header + "|";
						}

						myItem.IsExpanded = true;
						myItem.IsSelected = true;

						LastSelectedPath = LastSelectedPath + myItem.Header;
					}

					// Assigned on every row, so after the loop it holds the recorded path, or an
					// empty string if the selected inspection is no longer listed.
					LastRadTreeSelection = LastSelectedPath;

					// Make nodes open
					if (myItem.Name == selectedOID2)
					{
						if (item.PermitNumber != null)
						{
							newItem.IsExpanded = true;
							myPermit.IsExpanded = true;

							if (isWeight)
							{
								myWeight.IsExpanded = true;
							}
							else
							{
								myGrade.IsExpanded = true;
							}
						}
						else
						{
							newItem.IsExpanded = true;

							if (isWeight)
							{
								myWeight.IsExpanded = true;
							}
							else
							{
								myGrade.IsExpanded = true;
							}
						}

						myItem.IsExpanded = true;
						myItem.IsSelected = true;
					}


					foreach (object myObj in checkedList)
                    {
                        if (myObj.ToString().Equals(myItem.Header.ToString()))
                        {
                            myItem.IsChecked = true;
                        }
                    }


					// Unlisted certificate names fall to the default black. The imported colour
					// below overrides whatever is chosen here.
					switch (item.CertificateTypeServiceType.SelectedCertificate) { 

						case "Official":
						case "Official Commodity (AMA)":
						case "Export":
						case "Class X Weights (Official)":
						case "Class Y Weights (Official)":
						case "Stowage Exam (Official)":
						case "Commodity Weights (AMA Official)":

							myItem.Foreground = (Brush)bc.ConvertFrom("#000000");
							break;

						case "Official Sample Only":
						case "Official Commodity (AMA) Sample Only":
							myItem.Foreground = (Brush)bc.ConvertFrom("#CC1100");
							break;

						case "Submitted":
						case "Submitted Commodity (AMA)":
							myItem.Foreground = (Brush)bc.ConvertFrom("#ff6699");
							break;

						case "Official Commercial (OCIS)":
							myItem.Foreground = (Brush)bc.ConvertFrom("#66cc99");
							break;

						case "Submitted Commercial (OCIS)":
							myItem.Foreground = (Brush)bc.ConvertFrom("#99ccff");
							break;

						case "Warehouse":
							myItem.Foreground = (Brush)bc.ConvertFrom("#ffff66");
							break;
							
						case "Unofficial":
						case "Unofficial Stowage Exam":						
						case "Classified Weights 1 and 2 (Unofficial)":							
							myItem.Foreground = (Brush)bc.ConvertFrom("#C6AA25");
							break;

						default:
							myItem.Foreground = (Brush)bc.ConvertFrom("#000000");
							break;
					
					}

					if (item.IsImported == true)
					{
						myItem.Foreground = (Brush)bc.ConvertFrom("#800000");
					}



					// Only the exact name "proofingBar" gets viewCert. Every other tab name,
					// including "Proofing", gets viewCertPrint.
					if (currentTab == "proofingBar")
					{
						myItem.GotFocus += new RoutedEventHandler(viewCert);
					}
					else
					{
						myItem.GotFocus += new RoutedEventHandler(viewCertPrint);
					}


					// Add to Cust to Tree
					if (item.PermitNumber != null)
					{
						// Placement of the item. In a folder branch below, a folder is attached
						// when its parent is new. The Count == 1 test attaches the other folder
						// the first time a row of the other kind appears. Example for one permit:
						// a grade row adds Grades (Count 1). The next, a weight row, sees only
						// Grades and adds Weights. A third row sees Count 2 and just joins its
						// folder.
						if (addWeights == false)
						{
							myPermit.Items.Add(myItem);
						}
						else
						{
							if (isWeight)
							{
								if (isNewPermit)
								{
									myPermit.Items.Add(myWeight);
								}
								
								if (myPermit.Items.Count == 1)
								{
									RadTreeViewItem temp = (RadTreeViewItem)myPermit.Items[0];
									if (temp.Header == "Grades")
									{

										myPermit.Items.Add(myWeight);
									}
								}





								myWeight.Items.Add(myItem);
							}
							else
							{
								if (isNewPermit)
								{
									myPermit.Items.Add(myGrade);
								}



								if (myPermit.Items.Count == 1)
								{
									RadTreeViewItem temp = (RadTreeViewItem)myPermit.Items[0];
									if (temp.Header == "Weights")
									{
										myPermit.Items.Add(myGrade);
									}
								}



								myGrade.Items.Add(myItem);
							}
						}
					}
					else
					{

						// Rows without a permit go straight under the customer. Their folders are
						// attached to the customer node when the customer starts with this row.
						if (addWeights == false)
                        {
                            newItem.Items.Add(myItem);
						}
						else
						{
							if (isWeight)
							{
								if (isNewCust)
								{
									newItem.Items.Add(myWeight);
								}



								if (newItem.Items.Count == 1)
								{
									RadTreeViewItem temp = (RadTreeViewItem)newItem.Items[0];
									if (temp.Header == "Grades")
									{

										newItem.Items.Add(myWeight);
									}
								}



								myWeight.Items.Add(myItem);
							}
							else
							{
								if (isNewCust)
								{
									newItem.Items.Add(myGrade);
								}



								if (newItem.Items.Count == 1)
								{
									RadTreeViewItem temp = (RadTreeViewItem)newItem.Items[0];
									if (temp.Header == "Weights")
									{

										newItem.Items.Add(myGrade);
									}
								}



								myGrade.Items.Add(myItem);
							}
						}
					}

				}
			}


            // Restores the cursor and closes the progress window, if one was opened, once the tree
            // is built.
            this.Cursor = System.Windows.Input.Cursors.Arrow;

            if (progress != null)
            {
                progress.Close();
                progress = null;
            }


			// Let the open send page refresh its list
			if ((string)state == "sendResults")
			{
				// The page is only refreshed if the main frame is currently showing a
				// SendEmailsandFaxes page; otherwise the as-cast yields null and nothing happens.
				SendEmailsandFaxes sendPage = (App.myGlobals.BRIROTORMainWindow.ContentFrame.Content as SendEmailsandFaxes);

				if (sendPage != null)
				{
					sendPage.UpdateListFromRefresh();
				}
			}



			// Release the refresh mutex
			proc = Process.GetCurrentProcess();
			App.myGlobals.logger.LogStatus("UpdateRadTreeView - Current Memory: " + (proc.PrivateMemorySize64 / 1024 / 1024));
			}
			finally
			{
				// Setting this flag lets the next refresh run, even if anything above throws.
				refreshMutex = true;
			}
		}

		/// <summary>
		/// Focuses the node whose header path was stored by UpdateRadTreeView, splitting the path
		/// on "|". It does nothing when no path was stored or no node matches. As in the handler
		/// choice above, only "proofingBar" searches the pending tree.
		/// </summary>
		public void UpdateRadTreeFocus()
		{
			string selectionPath = LastRadTreeSelection;
			if (!string.IsNullOrWhiteSpace(selectionPath))
			{
				RadTreeViewItem item = null;
				if (currentTab == "proofingBar")
				{
					item = proofedRadTree.GetItemByPath(selectionPath, "|");
				}
				else
				{
					item = printedRadTree.GetItemByPath(selectionPath, "|");
				}

				if (item != null)
				{
					item.Focus();
				}
			}
		}
    }
}
