/*
 * Fills the weight certificate page from the shared inspection in App.myGlobals when the page
 * loads, and supplies two helpers for the commodity list and popup closing. Page_Loaded reads
 * currentWeightInspection to pick a fee in FeeGrid and restore the customer, location, service
 * point, consignee and carrier selections, the times, the remarks and the grain code. It also
 * shows a fee total and writes the matched service point back onto that shared inspection. The
 * page fields isF12Pressed, pulled and certType decide which steps run and which commodities are
 * offered.
 */
using POCO_Entities;
using System;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using Telerik.Windows.Controls;
using RadWindow = Telerik.Windows.Controls.RadWindow;

namespace BRIROTOR
{
    /// <summary>
    /// Interaction logic for WeightCertificate.xaml
    /// </summary>
    public partial class WeightCertificate : Page
    {
        /// <summary>
        /// Fee selection runs before the total is computed further down, so the total uses
        /// whichever fee ends up selected in FeeGrid. The grain code is set in the invoice branch
        /// and set again near the end.
        /// </summary>
        private void Page_Loaded(object sender, RoutedEventArgs e)
        {
            if (App.myGlobals.currentWeightInspection.Invoices == null || App.myGlobals.currentWeightInspection.Invoices.Count == 0)
            {
                // With no invoices, the last weight certificate fee is preselected if one is
                // stored.
                if (App.myGlobals.lastWeightCertFee != null)
                {
                    FeeGrid.SelectedItem = App.myGlobals.lastWeightCertFee;
                }
            }
            else
            {
                // Each invoice line whose fee definition is in the grid replaces the selection, so
                // the last matching line across all invoices stays selected. An invoice with no
                // lines puts the last stored fee back.
                foreach (Invoice inv in App.myGlobals.currentWeightInspection.Invoices)
                {
                    if (inv.InvoiceLineItems.Count < 1)
                    {
                        FeeGrid.SelectedItem = App.myGlobals.lastWeightCertFee;
                    }
                    else
                    {
                        foreach (var invLine in inv.InvoiceLineItems)
                        {
                            // SingleOrDefault yields null when no fee has the line's id, and a
                            // null is not found in the grid. It throws if two fees share that id.
                            FeeDefinition feeCont = App.myGlobals.feeList.Where(x => x.FeeDefinitionId == invLine.FeeDefinitionId).SingleOrDefault();
                            if (FeeGrid.Items.Contains(feeCont))
                            {
                                FeeGrid.SelectedItem = feeCont;
                            }
                        }
                    }

                }
                if (App.myGlobals.currentWeightInspection.ACCAbbreviation != null)
                {
                    grainCode.Text = App.myGlobals.currentWeightInspection.ACCAbbreviation.Abbreviation;
                }
                WeighMasterTxt.Text = App.myGlobals.currentWeightInspection.WeighMaster;

            }


            // When isF12Pressed is set, keyboard focus goes straight to the net weight box.
            if (isF12Pressed)
            {
                NetWeightTxt.Focus();
            }
            Inspection cert = App.myGlobals.currentWeightInspection;

            if (cert != null)
            {
                StartDateTimePicker.SelectedValue = App.myGlobals.currentWeightInspection.StartDateTime;
                FinishTimePicker.SelectedValue = App.myGlobals.currentWeightInspection.EndDateTime;
            }

            companyList.ItemsSource = App.myGlobals.customerList.OrderBy(x => x.Name);
            locationList.ItemsSource = App.myGlobals.customerList.OrderBy(x => x.Name);
            if (cert.CustomerConfigId != 0)
            {
                companyList.SelectedValue = cert.CustomerConfigId;
                companyList.SelectedItem = companyList.SelectedItem;
            }
            // The location list holds customer entries, so the stored location id is matched
            // against CustomerConfigId and that entry's Location text is shown in the box.
            if (cert.CustomerConfigLocationId != 0)
            {
                locationList.SelectedValue = cert.CustomerConfigLocationId;
                var location = App.myGlobals.customerList.Where(x => x.CustomerConfigId == Convert.ToInt32(locationList.SelectedValue)).FirstOrDefault();
                if (location != null)
                {
                    var text = location.Location;
                    locationList.SelectedItem = location;
                    locationList.Text = text;
                    text = "";
                }
            }
            if (cert.ServicePointId != 0)
            {
                servicePointList.SelectedValue = cert.ServicePointId;
                // The matched service point is also stored on the shared inspection, or null if no
                // service point has that id.
                var servicePoint = App.myGlobals.servicePointList.Where(x => x.ServicePointId == cert.ServicePointId).FirstOrDefault();
                servicePointList.SelectedItem = servicePoint;
                App.myGlobals.currentWeightInspection.ServicePoint = servicePoint;
            }

            // A zero or null consignee id leaves the consignee list unselected.
            if (cert.ConsigneeId != 0 && cert.ConsigneeId != null)
            {
                consigneeList.SelectedValue = cert.ConsigneeId;
            }

            if (cert.Quantity != null)
            {
                try
                {
                    // For example, a selected fee with Amount 12.50 and quantity text "3" shows
                    // "Total Fee: $37.50". Text that int.Parse rejects is caught and leaves the
                    // label unchanged.
                    if (!string.IsNullOrWhiteSpace(Quantity.Text))
                    {

                        int qty = int.Parse(Quantity.Text);
                        FeeDefinition feeDef = (FeeDefinition)FeeGrid.SelectedItem;
                        if (feeDef != null)
                        {
                            decimal totalAmount = (decimal)feeDef.Amount * Convert.ToDecimal(qty);
                            FeeTotalLabel.Content = "Total Fee: $" + totalAmount.ToString("0.00");
                        }
                    }
                }
                catch (Exception)
                {


                }
            }


            // When pulled is set, the remarks box keeps its current text instead of the stored
            // remarks.
            if (!pulled)
            {
                Remarks.Text = App.myGlobals.currentWeightInspection.Remarks;
            }

            if (App.myGlobals.currentWeightInspection.CompanyCarrierSampleMethod != null)
            {
                carrierList.SelectedValue = App.myGlobals.currentWeightInspection.CompanyCarrierSampleMethod.GrainCarrierId;
            }

            if (App.myGlobals.currentWeightInspection.ACCAbbreviation != null)
            {
                grainCode.Text = App.myGlobals.currentWeightInspection.ACCAbbreviation.Abbreviation;
                // The lost-focus handler is called directly with a new sender and new event args,
                // so its handling runs as if the user had left the grain code box.
                grainCode_LostFocus(new object(), new RoutedEventArgs());
            }

        }
        /// <summary>
        /// Picks the commodity list from certType, sorted by name. "Stowage Exam (Official)" shows
        /// every commodity, a type containing "AMA" shows all but ProductId 6, and any other type
        /// shows only ProductId 2.
        /// </summary>
        void PopulateGrainComboBoxes()
        {
            if (certType == "Stowage Exam (Official)")
            {
                CommodityComboBox.ItemsSource = App.myGlobals.commodityList.OrderBy(x => x.Name);
            }
            else
            {
                if (!certType.Contains("AMA"))
                {
                    CommodityComboBox.ItemsSource = App.myGlobals.commodityList.Where(x => x.ProductId == 2).OrderBy(x => x.Name);
                }
                else
                {
                    CommodityComboBox.ItemsSource = App.myGlobals.commodityList.Where(x => x.ProductId != 6).OrderBy(x => x.Name);

                }

            }
        }

        /// <summary>
        /// Closes the popup that raised the event only when its dialog result is true. A false or
        /// missing result does nothing.
        /// </summary>
        void OnConfirmClosedPopupValidation(object sender, WindowClosedEventArgs e)
        {

            if (e.DialogResult.HasValue)
            {
                if (e.DialogResult.Value)
                {
                    RadWindow typed = sender as RadWindow;
                    typed.Close();
                }
            }
        }
    }
}
