/*
 * Event handlers for the certificate page that keep its controls and the shared current inspection
 * in step with what the user picks. Leaving the carrier list reconfigures the carrier quantity
 * label and input, the movement controls, the inspection's Units and, for Export certificates, its
 * Movement, then rebuilds the sample-method choices for that carrier. Leaving the company and
 * location lists records the typed search text and resolves the location selection, including a
 * pending configLocationId that is cleared once it has been applied. The fumonisin handlers turn a
 * reading and the company's kit threshold into a result value, a display value and a remark, and
 * the fumonisin save button stores that threshold. The zearalenone and as-is handlers keep their
 * check controls exclusive, and the as-is handlers clear the as-is values before regrading.
 */
using System;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using POCO_Entities;

namespace BRIROTOR { 
    /// <summary>
    /// Interaction logic for Certificate.xaml
    /// </summary>
    public partial class Certificate : Page {
        /// <summary>
        /// Runs when the carrier list loses focus. It uses the carrier and the page's certType to
        /// set the quantity label and input, the movement controls and the current inspection's
        /// Units and Movement. It then rebuilds the sample-method list for the selected carrier.
        /// </summary>
        private void carrierList_LostFocus(object sender, RoutedEventArgs e) {
            // Convert.ToInt64 returns 0 for a null SelectedValue, so with no carrier selected the
            // sample-method filter below matches only rows whose GrainCarrierId is 0.
            long grainCarrierID = Convert.ToInt64(this.carrierList.SelectedValue);
            var carrierInputTxt = CarrierInput.Text;
            
            // The typed quantity survives only in view mode when text is already present. In every
            // other case the input is emptied, so every branch below that writes carrierInputTxt
            // back writes an empty string, and changing carrier while editing starts the quantity
            // blank.
            if (mode.ToLower() == "view" && !String.IsNullOrWhiteSpace(CarrierInput.Text))
                carrierInputTxt = CarrierInput.Text;
            else {
                CarrierInput.Text = "";
                carrierInputTxt = CarrierInput.Text;
            }

            // The branch is chosen by the displayed carrier name, not the selected value, so the
            // case labels must match the names exactly as shown; any other name, including an
            // empty one, falls to default. Some branches test certType.Contains("Unofficial") and
            // others test certType == "Unofficial", so a type that only contains that word takes
            // the first kind of test but not the second.
            switch (carrierList.Text) {
                // Types that don't contain Unofficial get a visible Pounds quantity. Outside
                // Export, only Unofficial types touch the movement controls here, so for other
                // types those controls keep whatever state the previous carrier left.
                case "Local":
                    if (!certType.Contains("Unofficial")) {
                        CarrierLabel.Visibility = System.Windows.Visibility.Visible;
                        CarrierLabel.Content = "Pounds";
                        CarrierInput.Visibility = System.Windows.Visibility.Visible;
                        CarrierInput.Text = carrierInputTxt;
                        App.myGlobals.currentInspection.Units = "Pounds";
                    }

                    if (this.certType != "Export") {
						if(certType.Contains("Unofficial"))
						{
							CarrierLabel.Visibility = System.Windows.Visibility.Hidden;
							CarrierLabel.Content = "Pounds";
						    CarrierInput.Visibility = System.Windows.Visibility.Hidden;
						    CarrierInput.Text = carrierInputTxt;
						    App.myGlobals.currentInspection.Units = "Pounds";
							movementDefault.Visibility = System.Windows.Visibility.Hidden;
							movementList.Visibility = System.Windows.Visibility.Hidden;
						}
                    }
                    else {
                        // Export always fixes the inspection's Movement to Export and hides the
                        // picker; only the caption text of movementDefault changes.
                        movementList.Visibility = System.Windows.Visibility.Hidden;
						App.myGlobals.currentInspection.Movement = "Export";
                        movementDefault.Content = "Movement is Export";
                    }
                    break;
                case "Other":
                case "Bags":
                    // This branch alone tests whether certType contains Submitted; such types keep
                    // the previous quantity and movement visibility, but the Export and Unofficial
                    // checks below still run for them.
                    if (!this.certType.Contains("Submitted")) {
                        CarrierLabel.Visibility = System.Windows.Visibility.Visible;
                        CarrierLabel.Content = "Pounds";
                        CarrierInput.Visibility = System.Windows.Visibility.Visible;
                        CarrierInput.Text = carrierInputTxt;
                        movementDefault.Visibility = System.Windows.Visibility.Visible;
                        movementList.Visibility = System.Windows.Visibility.Visible;
                        movementDefault.Content = "Movement";
                        App.myGlobals.currentInspection.Units = "Pounds";
                    }
                    if (certType == "Export") {
                        movementList.Visibility = System.Windows.Visibility.Hidden;
						App.myGlobals.currentInspection.Movement = "Export";
                        movementDefault.Content = "Movement is Export";
                    }
                    // An exact Unofficial type hides both the quantity and the movement controls
                    // and empties the label, but Units keeps whatever an earlier carrier set,
                    // because this branch doesn't write it.
                    if (certType == "Unofficial") {
                        movementDefault.Visibility = System.Windows.Visibility.Hidden;
                        movementList.Visibility = System.Windows.Visibility.Hidden;
                        CarrierLabel.Visibility = System.Windows.Visibility.Hidden;
                        CarrierLabel.Content = "";
                        CarrierInput.Visibility = System.Windows.Visibility.Hidden;
                        CarrierInput.Text = carrierInputTxt;
                    }
                    break;
                case "Bins": 
                    // Unofficial types hide the quantity; all other types show a Pounds quantity.
                    // The movement check below is separate, so for non-Export, non-Unofficial
                    // types the movement controls are left untouched.
                    if (certType.Contains("Unofficial")) {
                        CarrierLabel.Visibility = System.Windows.Visibility.Hidden;
                        CarrierLabel.Content = "";
                        CarrierInput.Visibility = System.Windows.Visibility.Hidden;
                        CarrierInput.Text = carrierInputTxt;
                        movementDefault.Visibility = System.Windows.Visibility.Hidden;
                        movementList.Visibility = System.Windows.Visibility.Hidden;
                    }
                    else {
                        CarrierLabel.Visibility = System.Windows.Visibility.Visible;
                        CarrierLabel.Content = "Pounds";
                        CarrierInput.Visibility = System.Windows.Visibility.Visible;
                        CarrierInput.Text = carrierInputTxt;
                        App.myGlobals.currentInspection.Units = "Pounds";
                    }
                    if (certType == "Export") {
                        this.movementList.Visibility = Visibility.Hidden;
                        App.myGlobals.currentInspection.Movement = "Export";
                        movementDefault.Content = "Movement is Export";
                    }
					else if (certType == "Unofficial"){
		                movementDefault.Visibility = System.Windows.Visibility.Hidden;
		                movementList.Visibility = System.Windows.Visibility.Hidden;
					}
                    break;
                case "Container":
                case "Container - Math":
                    // Container carriers record Containerlot and keep the quantity hidden; the
                    // label text becomes Units even though it isn't shown. CarrierInput.Text needs
                    // no write here because it already equals carrierInputTxt after the reset
                    // above.
                    if (!certType.Contains("Unofficial")) {
                        CarrierLabel.Content = "Units";
                        CarrierLabel.Visibility = System.Windows.Visibility.Hidden;
                        CarrierInput.Visibility = System.Windows.Visibility.Hidden;
                        App.myGlobals.currentInspection.Units = "Containerlot";
                    }
                    // For non-Export types the movement controls are first shown and then hidden
                    // again for Unofficial types, so these steps must stay in this order for
                    // Unofficial certificates to end up hidden.
                    if (this.certType != "Export") {
						movementList.Visibility = System.Windows.Visibility.Visible;
						movementDefault.Visibility = System.Windows.Visibility.Visible;
						movementDefault.Content = "Movement";
						if(certType.Contains("Unofficial"))
						{
							CarrierLabel.Content = "Units";
	                        CarrierLabel.Visibility = System.Windows.Visibility.Hidden;
	                        CarrierInput.Visibility = System.Windows.Visibility.Hidden;
							CarrierInput.Text = carrierInputTxt;
							App.myGlobals.currentInspection.Units = "Containerlot";
							movementDefault.Visibility = System.Windows.Visibility.Hidden;
							movementList.Visibility = System.Windows.Visibility.Hidden;
						}
                    }
                    else {
                        movementList.Visibility = System.Windows.Visibility.Hidden;
						App.myGlobals.currentInspection.Movement = "Export";
                        movementDefault.Content = "Movement is Export";
                    }
                    if (certType == "Unofficial") {
                        movementDefault.Visibility = System.Windows.Visibility.Hidden;
                        movementList.Visibility = System.Windows.Visibility.Hidden;
                    }
                    break;
                // Sacks follow the Local pattern with Pounds, except that non-Export types here
                // always end with the movement controls shown, unless the type contains
                // Unofficial.
                case "Sacks":
                    if (!certType.Contains("Unofficial")) {
                        CarrierLabel.Visibility = System.Windows.Visibility.Visible;
                        CarrierLabel.Content = "Pounds";
                        CarrierInput.Visibility = System.Windows.Visibility.Visible;
                        CarrierInput.Text = carrierInputTxt;
                        App.myGlobals.currentInspection.Units = "Pounds";
                    }

                    if (this.certType != "Export") {
						movementList.Visibility = System.Windows.Visibility.Visible;
						movementDefault.Visibility = System.Windows.Visibility.Visible;
						movementDefault.Content = "Movement";
						if(certType.Contains("Unofficial"))
						{
							CarrierLabel.Content = "Pounds";
							CarrierLabel.Visibility = System.Windows.Visibility.Hidden;
						    CarrierInput.Visibility = System.Windows.Visibility.Hidden;
						    CarrierInput.Text = carrierInputTxt;
						    App.myGlobals.currentInspection.Units = "Pounds";
							movementDefault.Visibility = System.Windows.Visibility.Hidden;
							movementList.Visibility = System.Windows.Visibility.Hidden;
						}
                    }
                    else {
                        movementList.Visibility = System.Windows.Visibility.Hidden;
						App.myGlobals.currentInspection.Movement = "Export";
                        movementDefault.Content = "Movement is Export";
                    }
                    break;
                // Barge quantities are in Bushels rather than Pounds; the visibility rules are
                // otherwise the same as for Sacks.
                case "Barge":
                    if (!certType.Contains("Unofficial")) {
                        CarrierLabel.Visibility = System.Windows.Visibility.Visible;
                        CarrierLabel.Content = "Bushels";
                        CarrierInput.Visibility = System.Windows.Visibility.Visible;
                        CarrierInput.Text = carrierInputTxt;
                        App.myGlobals.currentInspection.Units = "Bushels";
                    }

                    if (this.certType != "Export") {
						movementList.Visibility = System.Windows.Visibility.Visible;
						movementDefault.Visibility = System.Windows.Visibility.Visible;
						movementDefault.Content = "Movement";
						if(certType.Contains("Unofficial")) {
							CarrierLabel.Visibility = System.Windows.Visibility.Hidden;
							CarrierLabel.Content = "Bushels";
						    CarrierInput.Visibility = System.Windows.Visibility.Hidden;
						    CarrierInput.Text = carrierInputTxt;
						    App.myGlobals.currentInspection.Units = "Bushels";
							movementDefault.Visibility = System.Windows.Visibility.Hidden;
							movementList.Visibility = System.Windows.Visibility.Hidden;
						}
                    }
                    else {
                        movementList.Visibility = System.Windows.Visibility.Hidden;
						App.myGlobals.currentInspection.Movement = "Export";
                        movementDefault.Content = "Movement is Export";
                    }
                    break;
                // Truck sets Units to Trucklot and hides the quantity for every certificate type;
                // only the movement controls depend on certType.
                case "Truck":
                    CarrierLabel.Visibility = System.Windows.Visibility.Hidden;
                    CarrierInput.Visibility = System.Windows.Visibility.Hidden;
                    CarrierInput.Text = carrierInputTxt;
                    App.myGlobals.currentInspection.Units = "Trucklot";

                    if (this.certType != "Export") {
						movementList.Visibility = System.Windows.Visibility.Visible;
						movementDefault.Visibility = System.Windows.Visibility.Visible;
						movementDefault.Content = "Movement";
						if(certType.Contains("Unofficial"))
						{
				            CarrierLabel.Visibility = System.Windows.Visibility.Hidden;
				            CarrierInput.Visibility = System.Windows.Visibility.Hidden;
				            CarrierInput.Text = carrierInputTxt;
		                    App.myGlobals.currentInspection.Units = "Trucklot";
							movementDefault.Visibility = System.Windows.Visibility.Hidden;
							movementList.Visibility = System.Windows.Visibility.Hidden;
						}
                    }
                    else {
                        movementList.Visibility = System.Windows.Visibility.Hidden;
						App.myGlobals.currentInspection.Movement = "Export";
                        movementDefault.Content = "Movement is Export";
                    }
                    break;
                // Hopper sets Units to Carlot and hides the quantity for every type.
                case "Hopper":
                    CarrierLabel.Visibility = System.Windows.Visibility.Hidden;
                    CarrierInput.Visibility = System.Windows.Visibility.Hidden;
                    CarrierInput.Text = carrierInputTxt;
                    App.myGlobals.currentInspection.Units = "Carlot";

                    if (this.certType != "Export") {
						movementList.Visibility = System.Windows.Visibility.Visible;
						movementDefault.Visibility = System.Windows.Visibility.Visible;
						movementDefault.Content = "Movement";
						if(certType.Contains("Unofficial"))
						{
				            CarrierLabel.Visibility = System.Windows.Visibility.Hidden;
				            CarrierInput.Visibility = System.Windows.Visibility.Hidden;
				            // Only this branch changes BoolStowageExam, and it only ever makes it
				            // visible; nothing in this handler hides it again.
				            BoolStowageExam.Visibility = System.Windows.Visibility.Visible;
				            CarrierInput.Text = carrierInputTxt;
		                    App.myGlobals.currentInspection.Units = "Carlot";
							movementDefault.Visibility = System.Windows.Visibility.Hidden;
							movementList.Visibility = System.Windows.Visibility.Hidden;
						}
                    }
                    else {
                        movementList.Visibility = System.Windows.Visibility.Hidden;
						App.myGlobals.currentInspection.Movement = "Export";
                        movementDefault.Content = "Movement is Export";
                    }
                    break;
                case "Totes":
                // Totes uses an exact comparison, so any type other than exactly Unofficial,
                // including one that merely contains the word, gets the Pounds quantity.
                if (certType != "Unofficial")
                {
                        CarrierLabel.Visibility = System.Windows.Visibility.Visible;
                        CarrierLabel.Content = "Pounds";
                        CarrierInput.Visibility = System.Windows.Visibility.Visible;
                        CarrierInput.Text = carrierInputTxt;
                        App.myGlobals.currentInspection.Units = "Pounds";
                }
                    if (certType == "Export") {
                        movementList.Visibility = System.Windows.Visibility.Hidden;
						App.myGlobals.currentInspection.Movement = "Export";
                        movementDefault.Content = "Movement is Export";
                    }
                    if (certType == "Unofficial") {
                        movementDefault.Visibility = System.Windows.Visibility.Hidden;
                        movementList.Visibility = System.Windows.Visibility.Hidden;
						movementDefault.Content = "Movement";
                    }
                    break;
                // Submitted presets the sample method and adjusts only the movement controls; it
                // leaves the quantity controls and Units as they were.
                case "Submitted":
                    SampleMethodComboBox.Text = "Submitted";
                    if (certType == "Export") {
                        movementList.Visibility = System.Windows.Visibility.Hidden;
						App.myGlobals.currentInspection.Movement = "Export";
                        movementDefault.Content = "Movement is Export";
                    }
                    if (certType == "Unofficial") {
                        movementDefault.Visibility = Visibility.Hidden;
                        movementList.Visibility = Visibility.Hidden;
                        movementDefault.Content = "Movement";
                        SampleMethodComboBox.Text = "Submitted";
                    }
                    break;
                // Unknown carriers clear Units to an empty string and hide the quantity.
                default:
                    CarrierLabel.Visibility = System.Windows.Visibility.Hidden;
                    CarrierInput.Visibility = System.Windows.Visibility.Hidden;
                    CarrierInput.Text = carrierInputTxt;
                    App.myGlobals.currentInspection.Units = "";

                    if (this.certType != "Export") {
						movementList.Visibility = System.Windows.Visibility.Visible;
						movementDefault.Visibility = System.Windows.Visibility.Visible;
						movementDefault.Content = "Movement";
						if(certType.Contains("Unofficial"))
						{
                            CarrierLabel.Visibility = System.Windows.Visibility.Hidden;
                            CarrierInput.Visibility = System.Windows.Visibility.Hidden;
                            CarrierInput.Text = carrierInputTxt;
                            App.myGlobals.currentInspection.Units = "";
							movementDefault.Visibility = System.Windows.Visibility.Hidden;
							movementList.Visibility = System.Windows.Visibility.Hidden;
						}
                    }
                    else {
                        movementList.Visibility = System.Windows.Visibility.Hidden;
						App.myGlobals.currentInspection.Movement = "Export";
                        movementDefault.Content = "Movement is Export";
                    }
                    break;
            }
            // Rebuilds the choices from the cached company-carrier list, keeping only rows for the
            // current inspection company and the selected carrier and dropping the Dipper and
            // Weights probe methods. The result is sorted by ProbeMethod, and duplicates are
            // removed by Distinct using SampleMethod's own equality.
            SampleMethodComboBox.ItemsSource = App.myGlobals.companyCarrierSampleMethodList
                .Where(x=>x.InspectionCompanyId == App.myGlobals.currentCompanyConfig.InspectionCompany.InspectionCompanyId && x.GrainCarrierId == grainCarrierID 
                && x.SampleMethod.ProbeMethod != "Dipper" && x.SampleMethod.ProbeMethod != "Weights").Select(x=>x.SampleMethod).Distinct().OrderBy(x=>x.ProbeMethod);
            
             // The item list is replaced just above, so for an Unofficial certificate with the
             // Submitted carrier the sample-method text is set again afterwards. The Submitted
             // branch in the switch had already set it once.
             try{
                if(carrierList.Text != null && carrierList.Text.ToLower() == "submitted" && certType == "Unofficial")
                    SampleMethodComboBox.Text = "Submitted";
                
            } catch(Exception ss) {
                ss.ToString();
            }

        }
        /// <summary>
        /// Shows the selected customer's name in the box, then stores the box text as the last
        /// customer search. With nothing selected, the stored value is whatever the user typed.
        /// </summary>
        private void companyList_LostFocus(object sender, RoutedEventArgs e)
        {
            CustomerConfig customer = (CustomerConfig)this.companyList.SelectedItem;
            if(customer!= null)
                companyList.Text = customer.Name;

            previousCustomerSearch = companyList.Text;
        }

        /// <summary>
        /// Records the last typed location search, then settles the location selection, either from
        /// a pending configLocationId or by looking up the current selection again.
        /// </summary>
        private void locationList_LostFocus(object sender, RoutedEventArgs e)
        {
            // LostFocus bubbles, so this handler also fires when the combo's inner text box loses
            // focus; only in that case is the typed text kept as the previous location search.
            if(e.OriginalSource is TextBox)
            {
                TextBox comboTxt = (TextBox)e.OriginalSource;
                if(comboTxt != null)
                    previousLocationSearch = comboTxt.Text;
            }
            try{
                    // From here on the company list no longer selects items through autocomplete
                    // and no longer opens its drop-down when it gets focus.
                    companyList.CanAutocompleteSelectItems = false;
                    companyList.OpenDropDownOnFocus = false;
                    if(locationList.SelectedItem != null || configLocationId != "")
                    {
                        // A pending configLocationId is applied only when nothing is selected yet.
                        // It is pushed in as the selected value, then the matching customer config
                        // supplies the item and the shown Location text.
                        if(locationList.SelectedItem == null && configLocationId != "")
                        {
                            locationList.SelectedValue = configLocationId;
                            // The id is looked up again in the cached customer list. If no entry
                            // matches, FirstOrDefault returns null, the next line throws, and the
                            // catch below ends the handler with configLocationId still set.
                            CustomerConfig customerConfg = App.myGlobals.customerList.Where(x=> x.CustomerConfigId == Convert.ToInt32(this.locationList.SelectedValue)).FirstOrDefault();
                            var location = customerConfg.Location;
                            
                            locationList.SelectedItem = customerConfg;
                            locationList.Text = location;
                            location = "";
                            // Clearing the pending id means it is applied only once; later focus
                            // losses take the branch for an existing selection.
                            configLocationId = "";
                        }
                        else if(locationList.SelectedItem != null)
                        {
                            // With a selection present, the config is found again by
                            // SelectedValue, and both the selected item and the box text are reset
                            // to that entry and its Location. If no entry matches, the selection
                            // is left as it was.
                            var configLocation = App.myGlobals.customerList.Where(x=> x.CustomerConfigId == Convert.ToInt32(this.locationList.SelectedValue)).FirstOrDefault();
                            if(configLocation != null)
                            {
                                var location = configLocation.Location;
                            
                                locationList.SelectedItem = configLocation;
                                locationList.Text = location;
                                location = "";
                            }
                        }
                    }
            } catch(Exception ex){
                ex.ToString();
            }
            
        }

        /// <summary>
        /// Turns the fumonisin reading into a result value, a display value and a remark text,
        /// based on the checked radio button and the integer kit threshold. If the threshold text
        /// isn't a whole number, nothing changes at all.
        /// </summary>
        private void FUMRadioBtn_Checked(object sender, RoutedEventArgs e)
        {
            Int64 fumThreshold;
            // The threshold must parse as an Int64; for example "4" works, but "4.5" or an empty
            // box fails and skips the rest of the handler.
            var isParsed = Int64.TryParse(FumKitThresholdTxt.Text, out fumThreshold);
            if (isParsed)
            {
                // A real sender is the button that was just checked. With a null sender the
                // handler instead reads whichever button is currently checked, and it doesn't
                // enable the save button.
                if (sender != null)
                {
                    // Any successful choice with a valid threshold enables saving the threshold.
                    FUMSaveBtn.IsEnabled = true;
                    RadioButton Fum_rdbtn_checked = (RadioButton)sender;
                    switch (Fum_rdbtn_checked.Name)
                    {
                        // The qualitative results use fixed 1 ppm wording and pass the box text
                        // through as the display value without parsing it.
                        case "QualFum1RadioBtn":
                            FumonisinIDWValue = "<=1";
                            FumonisinDisplayValue = fumonisinTxtBox.Text;
                            ActualFUMRemarkTxtBlock.Text = "Fumonisin equal to or less than 1 ppm.";
                            break;
                        case "QualFum2RadioBtn":
                            FumonisinIDWValue = ">1";
                            FumonisinDisplayValue = fumonisinTxtBox.Text;
                            ActualFUMRemarkTxtBlock.Text = "Fumonisin exceeds 1 ppm.";
                            break;
                        case "QuanFum1RadioBtn":
                            // Text that isn't a number leaves the result and remark as they
                            // were.
                            decimal fum1;
                            if (!decimal.TryParse(fumonisinTxtBox.Text, out fum1))
                                break;
                            // With threshold 4, a reading of 0.3 gives "<=0.5" and display "0.3".
                            // A reading of 0.5 is still at or below the limit.
                            if (fum1 <= 0.5M)
                            {
                                FumonisinIDWValue = "<=0.5";
                                FumonisinDisplayValue = string.Format("{0:0.0}", fum1);
                                ActualFUMRemarkTxtBlock.Text = "Fumonisin equal to or less than 0.5 ppm.";
                            }
                            else if (fum1 <= fumThreshold + 0.4M)
                            {
                                string fum1IDWstr = string.Format("{0:0}", fum1);
                                FumonisinIDWValue = fum1IDWstr;
                                FumonisinDisplayValue = fum1IDWstr;
                                ActualFUMRemarkTxtBlock.Text = "Fumonisin " + fum1IDWstr + " ppm.";
                            }
                            else
                            {
                                // With threshold 4, a reading of 4.6 gives result ">4" while the
                                // display value is the rounded reading, "5".
                                FumonisinIDWValue = ">" + fumThreshold;
                                FumonisinDisplayValue = string.Format("{0:0}", fum1);
                                ActualFUMRemarkTxtBlock.Text = "Fumonisin exceeds " + fumThreshold + " ppm.";
                            }
                            break;
                        case "QuanFum2RadioBtn":
                            decimal fum2;
                            if (!decimal.TryParse(fumonisinTxtBox.Text, out fum2))
                                break;
                            // Unlike the first quantitative button, readings at or below 0.5 are
                            // reported as not detected, with "<0.5" as both the result and the
                            // display value.
                            if (fum2 <= 0.5M)
                            {
                                FumonisinIDWValue = "<0.5";
                                FumonisinDisplayValue = "<0.5";
                                ActualFUMRemarkTxtBlock.Text = "Fumonisin not detected.";
                            }
                            else if (fum2 <= fumThreshold)
                            {
                                string fum2IDWstr = string.Format("{0:0.0}", fum2);
                                FumonisinIDWValue = fum2IDWstr;
                                FumonisinDisplayValue = fum2IDWstr;
                                ActualFUMRemarkTxtBlock.Text = "Fumonisin " + fum2IDWstr + " ppm.";
                            }
                            else
                            {
                                FumonisinIDWValue = ">" + fumThreshold;
                                FumonisinDisplayValue = string.Format("{0:0.0}", fum2);
                                ActualFUMRemarkTxtBlock.Text = "Fumonisin exceeds " + fumThreshold + " ppm.";
                            }
                            break;
                        // This choice ignores the box and always reports not detected.
                        case "QuanFum3RadioBtn":
                            FumonisinIDWValue = "<0.5";
                            FumonisinDisplayValue = "0.0";
                            ActualFUMRemarkTxtBlock.Text = "Fumonisin not detected.";
                            break;
                    }
                }
                else
                {
                    // IsChecked is a nullable bool, so .Value throws if a button is in the
                    // indeterminate state. The first checked button in this order decides the
                    // result.
                    if (QualFum1RadioBtn.IsChecked.Value)
                    {
                        FumonisinIDWValue = "<=1";
                        FumonisinDisplayValue = fumonisinTxtBox.Text;
                        ActualFUMRemarkTxtBlock.Text = "Fumonisin equal to or less than 1 ppm.";
                    }
                    else if (QualFum2RadioBtn.IsChecked.Value)
                    {
                        FumonisinIDWValue = ">1";
                        FumonisinDisplayValue = fumonisinTxtBox.Text;
                        ActualFUMRemarkTxtBlock.Text = "Fumonisin exceeds 1 ppm.";
                    }
                    else if (QuanFum1RadioBtn.IsChecked.Value)
                    {
                        // Convert.ToDecimal throws on text that isn't a number, whereas the sender
                        // path skips the update for such text.
                        decimal fum1 = Convert.ToDecimal(fumonisinTxtBox.Text);
                        if (fum1 <= 0.5M)
                        {
                            FumonisinIDWValue = "<=0.5";
                            FumonisinDisplayValue = string.Format("{0:0.0}", fum1);
                            ActualFUMRemarkTxtBlock.Text = "Fumonisin equal to or less than 0.5 ppm.";
                        }
                        else if (fum1 <= fumThreshold + 0.4M)
                        {
                            string fum1IDWstr = string.Format("{0:0}", fum1);
                            FumonisinIDWValue = fum1IDWstr;
                            FumonisinDisplayValue = fum1IDWstr;
                            ActualFUMRemarkTxtBlock.Text = "Fumonisin " + fum1IDWstr + " ppm.";
                        }
                        else
                        {
                            FumonisinIDWValue = ">" + fumThreshold;
                            FumonisinDisplayValue = string.Format("{0:0}", fum1);
                            ActualFUMRemarkTxtBlock.Text = "Fumonisin exceeds " + fumThreshold + " ppm.";
                        }
                    }
                    else if (QuanFum2RadioBtn.IsChecked.Value)
                    {
                        decimal fum2 = Convert.ToDecimal(fumonisinTxtBox.Text);
                        // On this path a reading at or below 0.5 gets the display value "0.0",
                        // where the sender path shows "<0.5".
                        if (fum2 <= 0.5M)
                        {
                            FumonisinIDWValue = "<0.5";
                            FumonisinDisplayValue = "0.0";
                            ActualFUMRemarkTxtBlock.Text = "Fumonisin not detected.";
                        }
                        else if (fum2 <= fumThreshold)
                        {
                            string fum2IDWstr = string.Format("{0:0.0}", fum2);
                            FumonisinIDWValue = fum2IDWstr;
                            FumonisinDisplayValue = fum2IDWstr;
                            ActualFUMRemarkTxtBlock.Text = "Fumonisin " + fum2IDWstr + " ppm.";
                        }
                        else
                        {
                            FumonisinIDWValue = ">" + fumThreshold;
                            FumonisinDisplayValue = string.Format("{0:0.0}", fum2);
                            ActualFUMRemarkTxtBlock.Text = "Fumonisin exceeds " + fumThreshold + " ppm.";
                        }
                    }
                    else if (QuanFum3RadioBtn.IsChecked.Value)
                    {
                        FumonisinIDWValue = "<0.5";
                        FumonisinDisplayValue = "0.0";
                        ActualFUMRemarkTxtBlock.Text = "Fumonisin not detected.";
                    }
                }
            }
        }

        /// <summary>
        /// Stores the kit threshold on the in-memory company config and sends it to the service
        /// with the current session id, then closes the popup.
        /// </summary>
        private void FUMSaveBtn_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // A non-numeric threshold throws here, before anything is stored, so neither the
                // cached config nor the service is changed.
                long fumKitThreshold = Convert.ToInt64(FumKitThresholdTxt.Text);
                // The cached value is updated before the service call, so if the call fails the
                // in-memory threshold already holds the new value while the stored one may not.
                App.myGlobals.currentCompanyConfig.InspectionCompany.FumKitThreshold = fumKitThreshold;
                App.WCFClient.saveInspectionCompanyFumThreshold(App.myGlobals.currentCompanyConfig.InspectionCompanyId, fumKitThreshold,App.myGlobals.session.ActiveSessionId);
            }
            catch(Exception ex)
            {
                App.myGlobals.logger.LogError("Error saving fum kit threshold " + ex.ToString());
            }
            // The popup closes whether the save worked or failed; the only trace of a failure is
            // the log entry.
            fumPopup.Close();
        }

        private void FUMCancelBtn_Click(object sender, RoutedEventArgs e)
        {
            fumPopup.Close();
        }

        private void ZEARRadioBtn_Checked(object sender, RoutedEventArgs e)
        {
            // Whichever zearalenone button is checked clears the other three, so the four buttons
            // act as one exclusive choice. The null test adds nothing, because IsChecked == true
            // is already false for null.
            if (ZEAR1RadioBtn.IsChecked == true && ZEAR1RadioBtn.IsChecked != null)
            {
                ZEAR2RadioBtn.IsChecked = false;
                ZEAR3RadioBtn.IsChecked = false;
                ZEAR4RadioBtn.IsChecked = false;
                IDWValueZEAR1.ToString();
                txtBlockZear1.ToString();
            }
            if (ZEAR2RadioBtn.IsChecked == true && ZEAR2RadioBtn.IsChecked != null)
            {
                ZEAR1RadioBtn.IsChecked = false;
                ZEAR3RadioBtn.IsChecked = false;
                ZEAR4RadioBtn.IsChecked = false;
                IDWValueZEAR2.ToString();
                txtBlockZear2.ToString();
            }
            if (ZEAR3RadioBtn.IsChecked == true && ZEAR3RadioBtn.IsChecked != null)
            {
                ZEAR1RadioBtn.IsChecked = false;
                ZEAR2RadioBtn.IsChecked = false;
                ZEAR4RadioBtn.IsChecked = false;
                IDWValueZEAR3.ToString();
                txtBlockZear3.ToString();
            }
            if (ZEAR4RadioBtn.IsChecked == true && ZEAR4RadioBtn.IsChecked != null)
            {
                ZEAR1RadioBtn.IsChecked = false;
                ZEAR2RadioBtn.IsChecked = false;
                ZEAR3RadioBtn.IsChecked = false;
                IDWValueZEAR4.ToString();
                txtBlockZear4.ToString();
            }
        }

        /// <summary>
        /// Save only closes the zearalenone popup; nothing here stores a value.
        /// </summary>
        private void ZearSaveBtn_Click(object sender, RoutedEventArgs e)
        {
            zearPopup.Close();
        }

        private void ZearCancelBtn_Click(object sender, RoutedEventArgs e)
        {
            zearPopup.Close();
        }

        /// <summary>
        /// Checking as-is unchecks the specified option, clears the as-is oil, protein and starch
        /// values and recalculates the grade.
        /// </summary>
        private void asIsCheckBox_Checked(object sender, RoutedEventArgs e)
        {
            var asIsBoxTemp = asIsCheckBox.IsChecked;
            // If the box is checked while its group is disabled, the handler returns early and
            // leaves the specified box, the values and the grade untouched. A null or false state
            // still falls through to the clearing steps.
            if(asIsBoxTemp.HasValue && asIsBoxTemp.Value && !this.asIsCheckBoxGroup.IsEnabled)
                return;
            specifiedCheckBox.IsChecked = false;
            AsisOilValue = "";
            AsisProteinValue = "";
            AsisStarchValue = "";
            this.CalculateGrade();
        }

        private void asIsCheckBox_Unchecked(object sender, RoutedEventArgs e)
        {
            // Clearing and regrading happen only when the box is definitely false; a null state
            // leaves the values as they were.
            var asIsBoxTemp = asIsCheckBox.IsChecked;
            if(asIsBoxTemp.HasValue && !asIsBoxTemp.Value)
            {
                AsisOilValue = "";
                AsisProteinValue = "";
                AsisStarchValue = "";
                this.CalculateGrade();
            }
        }
    }
}
