using System;
using System.Linq;
using System.Text.RegularExpressions;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;

namespace BRIROTOR
{
	public partial class Certificate : System.Windows.Controls.Page
	{
		// Set editable properties of the certificate
		public void ChangeEditable(bool isEditable)
		{
			// Grading panel  
			CorrectionChargeCheckBox.IsEnabled = isEditable; // can charge for correction (SSP or gated certs)
			exemptionChckBox.IsEnabled = isEditable;
			SSPcheckbox.IsEnabled = isEditable;
			GrainGrade.IsReadOnly = !isEditable;
			Remarks.IsReadOnly = !isEditable;
			grainCode.IsReadOnly = !isEditable;
			for (int i = 1; i < 19; i++)  // All factor textboxes
			{
				TextBox factorTextbox = (TextBox)FactorsPanel.FindName("TextBox" + i);
				factorTextbox.IsReadOnly = !isEditable;
				// Exception: Hotkeys in factor textboxes need the KeyDown event available whether editable or not
				factorTextbox.KeyDown += Page_KeyDown;
			}


			// Grain panel
			SubclassComboBox.IsEnabled = isEditable;
			ClassComboBox.IsEnabled = isEditable;
			CommodityComboBox.IsEnabled = isEditable;

			// Required panel
			PanTicketNum.IsReadOnly = !isEditable;
			companyList.IsEnabled = isEditable;
			locationList.IsEnabled = isEditable;
			DateOfSample.IsReadOnly = !isEditable;
			PermitNumber.IsReadOnly = !isEditable;
			Identification.IsReadOnly = !isEditable;
			consigneeList.IsEnabled = isEditable;
			carrierList.IsEnabled = isEditable;
			SampleMethodComboBox.IsEnabled = isEditable;
			movementList.IsEnabled = isEditable;
			BoolTop.IsEnabled = isEditable;
			BoolBottomSampled.IsEnabled = isEditable;
			BoolStowageExam.IsEnabled = isEditable;
			BoolUserFee.IsEnabled = isEditable;
			BoolDelivery.IsEnabled = isEditable;
			Quantity.IsReadOnly = !isEditable;
			BoolComposite.IsEnabled = isEditable;
			inspectorList.IsEnabled = isEditable;
			DateOfService.IsReadOnly = !isEditable;
			servicePointList.IsEnabled = isEditable;

			// Optional panel
			CarrierInput.IsReadOnly = !isEditable;
			ForceToSampleGradeCheckbox.IsEnabled = isEditable;
			FreeInspectionCheckbox.IsEnabled = isEditable;
			SampleDepth.IsReadOnly = !isEditable;
			countryList.IsEnabled = isEditable;

			// Fees panel
			FeesGrid.IsEnabled = isEditable;
			UnofficialFeesBtn.IsEnabled = isEditable;

			// Extra materials panel
			CorrectBtn.IsEnabled = isEditable;
			ReInspectBtn.IsEnabled = isEditable;
			UnofficialGradeComboBox.IsEnabled = isEditable;

			// Correct and Reinspect panel
			SurrenderedCheckBox.IsEnabled = isEditable;
			PreviousNumberTxt.IsReadOnly = !isEditable;
			PreviousDatePicker.IsReadOnly = !isEditable;
			CorrectionDueToTxt.IsReadOnly = !isEditable;
			BasisRadioBtn.IsEnabled = isEditable;
			ReProbeRadioBtn.IsEnabled = isEditable;
			AllOtherResultsCheckBox.IsEnabled = isEditable;
			asIsCheckBoxGroup.IsEnabled = isEditable;
			SyradexBlackLightPositiveCheckbox.IsEnabled = isEditable;
			SyradexBlackLightNegativeCheckbox.IsEnabled = isEditable;

			SpecialGrades.IsEnabled = isEditable;  // special grade chips for official or unofficial
 		}


		// Handle the mouse down event on factor labels to reinspect individual factors on the cert
		private void FactorLbl_MouseDown(object sender, MouseButtonEventArgs e)
		{
			TextBlock lblName = (TextBlock)sender;

			// Red is the only marker of reinspect status, so the label colour and reinspectedItems
			// must be changed together. Names must end in digits, as in "Label7" giving 7; a name
			// without trailing digits makes Convert.ToInt64 fail on an empty match.
			if (lblName.Foreground != Brushes.Red) // textblock is black so highlight it in red
			{
				lblName.Foreground = Brushes.Red; // highlight the label red
				var regEx = @"(\d+)$"; // only want the numbers from the end of "Label#"
				Match match = Regex.Match(lblName.Name, regEx); // get the number from "Label#"
				long slot = Convert.ToInt64(match.Value); // convert the match to a long
				reinspectedItems.Add(slot); // need to reinspect this label/textbox

				// Highlight the corresponding textbox to show that it is being reinspected
				TextBox txtBox = (TextBox)FactorsPanel.FindName("TextBox" + slot);
				// A yellow border (#FFFFEA00) marks factors that are linked, so selecting one of
				// them also selects every other yellow-bordered factor whose label is still black.
				// Only labels that are exactly black are pulled in, so a label already red is
				// never added twice.
				if (txtBox.BorderBrush.ToString() == "#FFFFEA00")
				{
					// search for other highlighted textboxes
					for (int i = 1; i < 19; i++)
					{
						TextBox examineTxtBox = (TextBox)FactorsPanel.FindName("TextBox" + i);

						if (examineTxtBox.BorderBrush.ToString() == "#FFFFEA00")
						{
							TextBlock examine = (TextBlock)FactorsPanel.FindName("Label" + i);
							if (examine.Foreground.ToString() == "#FF000000")
							{
								examine.Foreground = Brushes.Red; // highlight the label red
								var regEx2 = @"(\d+)$"; // only want the numbers from the end of "Label#"
								Match match2 = Regex.Match(examine.Name, regEx2); // get the number from "Label#"
								long linkedSlot = Convert.ToInt64(match2.Value); // convert the match to a long
								reinspectedItems.Add(linkedSlot); // need to reinspect this label/textbox
							}
						}
					}
				}
			}
			else // label is already a different color (red) so just set it back to black from a reinspect status
			{
				lblName.Foreground = Brushes.Black;
				var regEx = @"(\d+)$";
				Match match = Regex.Match(lblName.Name, regEx);
				long slot = Convert.ToInt64(match.Value);
				reinspectedItems.Remove(slot); // remove label/textbox from reinspect list


				// Get the color of the corresponding textbox to show that it is being reinspected
				TextBox txtBox = (TextBox)FactorsPanel.FindName("TextBox" + slot);
				// Deselecting a yellow-bordered factor also deselects every other red
				// yellow-bordered factor, keeping the linked group in step both ways.
				if (txtBox.BorderBrush.ToString() == "#FFFFEA00")
				{
					// Uncheck other designated reinspect labels
					for (int i = 1; i < 19; i++)  // search for other highlighted textboxes
					{
						TextBox examineTxtBox = (TextBox)FactorsPanel.FindName("TextBox" + i);

						if (examineTxtBox.BorderBrush.ToString() == "#FFFFEA00")
						{
							TextBlock examine = (TextBlock)FactorsPanel.FindName("Label" + i);
							if (examine.Foreground == Brushes.Red)
							{
								examine.Foreground = Brushes.Black; // set the label back to black
								var regEx2 = @"(\d+)$"; // only want the numbers from the end of "Label#"
								Match match2 = Regex.Match(examine.Name, regEx2); // get the number from "Label#"
								long linkedSlot = Convert.ToInt64(match2.Value); // convert the match to a long
								reinspectedItems.Remove(linkedSlot); // remove label/textbox from reinspect list
							}
						}
					}

				}
			}

			// Both branches fall through to here, so the reinspection text and grade are refreshed
			// after every click, whether a factor was added or removed.
			ReinspectionTextChanged();
			CalculateGrade(); // recalculate the grade based on reinspected items
		}


		// Sets the carrier sample method, the sampling checkboxes and the movement based on the selected sample method
		private void SampleMethodComboBox_SelectionChanged(object sender, SelectionChangedEventArgs e)
		{
			if (SampleMethodComboBox.SelectedValue == null)
				return;

			// Set after the null check so that clearing the selection does not flag the fees or
			// remarks for an update.
			samplemethodChanged = true; // used to determine if a combobox is changed that needs/may need to update the fees/remarks
										// This is intentionally after the return condition if "null"

			// Set the company method list first
			if (carrierList.SelectedValue != null) // pointless to look for a company carrier list if carrier hasn't been chosen
			{
				var id = Convert.ToInt64(carrierList.SelectedValue); // the currently selected carrier
				var sampleMethodId = Convert.ToInt64(SampleMethodComboBox.SelectedValue);

				App.myGlobals.currentInspection.CompanyCarrierSampleMethod = (from c in App.myGlobals.companyCarrierSampleMethodList where c.GrainCarrierId == id && c.SampleMethodId == sampleMethodId select c).Take(1).FirstOrDefault();
			}

			// Set the check boxes set list
			var selectedSampleMethod = (from sm in App.myGlobals.sampleMethodList where sm.SampleMethodId == Convert.ToInt64(SampleMethodComboBox.SelectedValue) select sm).FirstOrDefault();

			// Set top sampled
			if (selectedSampleMethod.SampleDepth != 0)
			{
				BoolTop.IsChecked = true;
			}
			else
				BoolTop.IsChecked = false;
			// Called directly so the sample depth field follows the new BoolTop state. The sender
			// here is the combo box, which is why BoolTop_Click skips moving focus.
			BoolTop_Click(sender, e);


			// Set bottom sampled or not
			switch (selectedSampleMethod.BottomNotSampledAction)
			{
				case "checked":
					BoolBottomSampled.Visibility = Visibility.Visible;
					BoolBottomSampled.IsChecked = true;
					break;
				case "disabled":
					BoolBottomSampled.Visibility = Visibility.Collapsed;
					BoolBottomSampled.IsChecked = false;
					break;
				case "unchecked":
					BoolBottomSampled.Visibility = Visibility.Visible;
					BoolBottomSampled.IsChecked = false;
					break;
				// Any unknown action value is handled the same as "unchecked".
				default:
					BoolBottomSampled.Visibility = Visibility.Visible;
					BoolBottomSampled.IsChecked = false;
					break;

			}

			// Both SelectedValue values are compared as objects with the string "Submitted". A
			// carrier that is still null throws here.
			if ((SampleMethodComboBox.SelectedValue).Equals("Submitted") && ((carrierList.SelectedValue).Equals("Submitted")))
			{
				movementDefault.Visibility = Visibility.Collapsed;
				movementList.SelectedValue = null;
				movementList.Visibility = Visibility.Collapsed;
			}

			// Mechanical Diverter checks the Stowage checkbox
			if (SampleMethodComboBox.Text == "Mechanical Diverter" && carrierList.Text == "Hopper")
			{
				// The stowage box is only auto-checked when no sample method had been recorded
				// yet, so changing the method later never overrides a choice the user made.
				if (BoolStowageExam.IsChecked != true && !certType.Contains("Unofficial") && previousSampleMethod == "")
				{
					BoolStowageExam.IsChecked = true;
					BoolStowageExam_Click(this, e);
				}
			}

			if (SampleMethodComboBox.Text == "Local Probe")
			{
				if (certType == "Export")
				{
					movementList.Visibility = Visibility.Collapsed;
					App.myGlobals.currentInspection.Movement = "Export";
					movementDefault.Content = "Movement is Export";
					return;
				}
				else if (carrierList.Text == "Local")
				{
					SampleDepth.Text = "";
					BoolBottomSampled.IsChecked = false;
					movementDefault.Content = "Movement is Local";
					movementList.Visibility = Visibility.Collapsed;
					App.myGlobals.currentInspection.Movement = "Local";
					return;
				}
				else
				{
					SampleDepth.Text = "";
					BoolBottomSampled.IsChecked = false;
					movementDefault.Content = "Movement is Local";
					movementList.Visibility = Visibility.Collapsed;
					App.myGlobals.currentInspection.Movement = "Local";
					return;
				}
			}
			else
			{
				if (certType == "Export")
				{
					movementList.Visibility = Visibility.Collapsed;
					App.myGlobals.currentInspection.Movement = "Export";
					movementDefault.Content = "Movement is Export";
					return;
				}
				else if (certType != "Unofficial")
				{
					movementList.Visibility = Visibility.Visible;
					movementDefault.Visibility = Visibility.Visible; // this label is "*Movement is" by default
					movementDefault.Content = "Movement";
				}
			}

			// Every Local Probe branch and the Export branch return earlier, so
			// previousSampleMethod is only recorded for other methods on non-Export certs.
			previousSampleMethod = SampleMethodComboBox.Text;

		}

		/// <summary>
		/// A checked box shows the depth field and fills it, with 12 for Export and the method's
		/// own depth otherwise. An unchecked box hides the field and clears the stored depth to
		/// null.
		/// </summary>
		private void BoolTop_Click(object sender, System.Windows.RoutedEventArgs e)
		{
			if (BoolTop.IsChecked == true) // Need to set sample depth
			{
				this.SampleDepthLabel.Visibility = System.Windows.Visibility.Visible;
				this.SampleDepth.Visibility = System.Windows.Visibility.Visible;
				if (SampleMethodComboBox.SelectedValue != null)
				{
					if (certType == "Export")
					{
						SampleDepth.Text = "12";
					}
					else
					{
						// Ids are compared as strings so the stored id type and SelectedValue type
						// need not match. A missing method throws on .SampleDepth.
						SampleDepth.Text = (from x in App.myGlobals.sampleMethodList
											where x.SampleMethodId.ToString() ==
												SampleMethodComboBox.SelectedValue.ToString()
											select x).FirstOrDefault().SampleDepth.ToString();
					}
				}
			}
			else
			{
				this.SampleDepthLabel.Visibility = System.Windows.Visibility.Collapsed;
				this.SampleDepth.Visibility = System.Windows.Visibility.Collapsed;
				SampleDepth.Text = "";
				App.myGlobals.currentInspection.SampleDepth = null;
			}

			// Focus on this controls but avoid focus if used to trigger event on checkbox
			if (sender != null && sender.GetType().Name != "RadComboBox")
			{
				BoolTop.Focus();
			}


		}


		private void ForceToSampleGradeCheckbox_Checked(object sender, System.Windows.RoutedEventArgs e)
		{
			CalculateGrade(); // update the grade calculation
		}

		private void ForceToSampleGradeCheckbox_Unchecked(object sender, System.Windows.RoutedEventArgs e)
		{
			CalculateGrade(); // update the grade calculation
		}

		// Handles when stowage exam checkbox will be displayed and will be checked
		private void BoolStowageExam_Click(object sender, System.Windows.RoutedEventArgs e)
		{

			// Set auto remarks for stowage area
			if ((BoolStowageExam.IsChecked == true) && BoolStowageExam.Visibility == Visibility.Visible)
			{
				// Text is swapped in place rather than appended, so only one stowage sentence
				// stays in AutoRemarks. The new sentence is added with no space before it.
				if (AutoRemarks.Text.Contains("Stowage area not examined."))
				{
					AutoRemarks.Text = AutoRemarks.Text.Replace("Stowage area not examined.", "Stowage area examined.");
				}
				else
				{
					AutoRemarks.Text = AutoRemarks.Text + "Stowage area examined.";
				}
			}
			else if (BoolStowageExam.Visibility == Visibility.Visible)
			{
				if (AutoRemarks.Text.Contains("Stowage area examined."))
				{
					AutoRemarks.Text = AutoRemarks.Text.Replace("Stowage area examined.", "Stowage area not examined.");
				}
				else if (!AutoRemarks.Text.Contains("Stowage area not examined."))
				{
					AutoRemarks.Text = AutoRemarks.Text + "Stowage area not examined."; // skip adding a second instance
				}
			}
			else
			{
				AutoRemarks.Text = AutoRemarks.Text.Replace("Stowage area examined.", "");
				AutoRemarks.Text = AutoRemarks.Text.Replace("Stowage area not examined.", "");
			}

			if (sender != null) // set focus only when the checkbox itself raised the event
			{
				try
				{
					Control control = (Control)sender;
					if (control.Name == "BoolStowageExam")
					{
						BoolStowageExam.Focus();
					}
				}
				catch (Exception) { }
			}

		}

		// Replicate keyboard up/down arrows for keypad use on certificate
		public void keyboardButtonSpecial_Click(object sender, RoutedEventArgs e)
		{
			switch (((System.Windows.Controls.Button)sender).Content.ToString())
			{

				case "Up":

					// Keys are only simulated while a ListViewItem has focus. The keystroke is
					// sent both through SendKeys and as a WPF KeyDown event raised through the
					// InputManager.
					if (Keyboard.FocusedElement.GetType() == typeof(System.Windows.Controls.ListViewItem))
					{

						System.Windows.Forms.SendKeys.SendWait("{UP}");
						KeyEventArgs k = new KeyEventArgs(Keyboard.PrimaryDevice, Keyboard.PrimaryDevice.ActiveSource, 0, Key.Up);
						k.RoutedEvent = Keyboard.KeyDownEvent;
						InputManager.Current.ProcessInput(k);
					}

					break;

				case "Down":

					if (Keyboard.FocusedElement.GetType() == typeof(System.Windows.Controls.ListViewItem))
					{

						System.Windows.Forms.SendKeys.SendWait("{DOWN}");
						KeyEventArgs k = new KeyEventArgs(Keyboard.PrimaryDevice, Keyboard.PrimaryDevice.ActiveSource, 0, Key.Down);
						k.RoutedEvent = Keyboard.KeyDownEvent;
						InputManager.Current.ProcessInput(k);
					}

					break;

				case "Left":

					if (Keyboard.FocusedElement.GetType() == typeof(System.Windows.Controls.ListViewItem))
					{

						System.Windows.Forms.SendKeys.SendWait("{LEFT}");
						KeyEventArgs k = new KeyEventArgs(Keyboard.PrimaryDevice, Keyboard.PrimaryDevice.ActiveSource, 0, Key.Left);
						k.RoutedEvent = Keyboard.KeyDownEvent;
						InputManager.Current.ProcessInput(k);
					}

					break;

				case "Right":

					if (Keyboard.FocusedElement.GetType() == typeof(System.Windows.Controls.ListViewItem))
					{

						System.Windows.Forms.SendKeys.SendWait("{RIGHT}");
						KeyEventArgs k = new KeyEventArgs(Keyboard.PrimaryDevice, Keyboard.PrimaryDevice.ActiveSource, 0, Key.Right);
						k.RoutedEvent = Keyboard.KeyDownEvent;
						InputManager.Current.ProcessInput(k);
					}

					break;
			}
		}


		// Handle the arrowkeys as a group of textboxes, not the default textbox by textbox method
		private void PanTicketNum_KeyDown(object sender, KeyEventArgs e)
		{
			// An empty ticket number blocks all navigation out of this box.
			if (PanTicketNum.Text == "")
				return;  // PanTicketNumber can't be empty before moving to the next control
			if (e.Key == Key.Tab)
			{
				// Tab over to the next TextBox for Company 
				companyList.Focus();
				// Focus has already moved away, and the text was checked as non-empty above, so
				// this refocus does not fire as things stand.
				if (PanTicketNum.Text == "")
					PanTicketNum.Focus();
				e.Handled = true;
			}
			if (e.Key == Key.Right) // Right arrow moves on to Identification
			{
				Identification.Focus();
				if (PanTicketNum.Text == "")
					PanTicketNum.Focus();
				e.Handled = true;
			}
			if (e.Key == Key.Down) // Down arrow sends a Right key to the focused textbox
			{
				if (Keyboard.FocusedElement.GetType() == typeof(System.Windows.Controls.TextBox))
				{

					System.Windows.Forms.SendKeys.SendWait("{RIGHT}");
					KeyEventArgs k = new KeyEventArgs(Keyboard.PrimaryDevice, Keyboard.PrimaryDevice.ActiveSource, 0, Key.Right);
					k.RoutedEvent = Keyboard.KeyDownEvent;
					InputManager.Current.ProcessInput(k);
				}
				e.Handled = true;
			}
			if (e.Key == Key.Return)
			{
				// Tab over to the next TextBox for Company 
				companyList.Focus();
				if (PanTicketNum.Text == "")
				{
					PanTicketNum.Focus();
					// This field is only reset when the focus bounces back to the ticket box.
					Rad_RX_CX_PopupWasOpen = "";
				}

				e.Handled = true;
			}
		}

		private void Identification_PreviewKeyDown(object sender, KeyEventArgs e)
		{
			if (e.Key == Key.Right) // Right arrow moves on to the grain code
			{
				grainCode.Focus();
				e.Handled = true;
			}
			if (e.Key == Key.Return)
			{
				// Tab over to the next TextBox for Consignee 
				consigneeList.Focus();
				e.Handled = true;
			}
			if (e.Key == Key.Down) // Down arrow sends a Right key to the focused textbox
			{
				if (Keyboard.FocusedElement.GetType() == typeof(System.Windows.Controls.TextBox))
				{

					System.Windows.Forms.SendKeys.SendWait("{RIGHT}");
					KeyEventArgs k = new KeyEventArgs(Keyboard.PrimaryDevice, Keyboard.PrimaryDevice.ActiveSource, 0, Key.Right);
					k.RoutedEvent = Keyboard.KeyDownEvent;
					InputManager.Current.ProcessInput(k);
				}
				e.Handled = true;
			}
		}

		private void TextBox_PreviewKeyDown(object sender, KeyEventArgs e)
		{
			// Factor boxes must be named "TextBox1" to "TextBox18", each with a matching "Label#",
			// because the trailing number is used for lookup and to step to the next factor.
			TextBox currentTextBox = (TextBox)sender; // TextBox on Cert currently in focus
			var regExCurrent = @"(\d+)$";
			Match matchForCurrent = Regex.Match(currentTextBox.Name, regExCurrent); // the textbox number that is focused
			long currentItemID = Convert.ToInt64(matchForCurrent.Value);
			string onTwoVal = "DON XX ppm.";
			string onOneVal = "DON equal to or less than XX ppm.";  // default <=XX
			string onThreeVal = "DON exceeds XX ppm.";
			string onFourVal = "DON not detected.";
			string txtboxLessOrEqual = "<=XX";  // default <=XX
			string txtboxEqual = "XX";
			string txtboxGreater = ">XX";
			string undetectable = "<0.5";

			#region Hot Keys (KP_1 -> '<=XX', KP_2 -> 'XX', KP_3 -> '>XX', KP_4 -> '<0.5')

			// IDW DON <=XX (default)
			if ((e.Key == Key.NumPad1 && VomitoxinPanel.Visibility == Visibility.Visible) || (e.Key == Key.D1 && VomitoxinPanel.Visibility == Visibility.Visible))
			{
				//Determine which factor they are on
				TextBlock factorLabel = (TextBlock)FactorsPanel.FindName("Label" + currentItemID);
				if (factorLabel.Text == "DON" && !string.IsNullOrWhiteSpace(currentTextBox.Text)) // If the current TextBox in focus is for DON and has a value
				{
					txtBoxDON = onOneVal;
					IDWValueDON = txtboxLessOrEqual;
					if (currentItemID < 18)
					{
						TextBox nextTextBox = (TextBox)FactorsPanel.FindName("TextBox" + (currentItemID + 1));
						nextTextBox.Focus();
					}
					else
					{
						Quantity.Focus();
					}
					e.Handled = true;
					HotkeyPanel.Visibility = Visibility.Visible;
					VomitoxinPanel.Visibility = Visibility.Collapsed;

				}
			}

			// IDW DON XX 
			if ((e.Key == Key.NumPad2 && VomitoxinPanel.Visibility == Visibility.Visible) || (e.Key == Key.D2 && VomitoxinPanel.Visibility == Visibility.Visible))
			{
				//Determine which factor they are on
				TextBlock factorLabel = (TextBlock)FactorsPanel.FindName("Label" + currentItemID);
				if (factorLabel.Text == "DON" && !string.IsNullOrWhiteSpace(currentTextBox.Text)) // If the current TextBox in focus is for DON and has a value
				{
					txtBoxDON = onTwoVal;
					IDWValueDON = txtboxEqual;
					e.Handled = true;
					if (currentItemID < 18)
					{
						TextBox nextTextBox = (TextBox)FactorsPanel.FindName("TextBox" + (currentItemID + 1));
						nextTextBox.Focus();
					}
					else
					{
						Quantity.Focus();
					}
					HotkeyPanel.Visibility = Visibility.Visible;
					VomitoxinPanel.Visibility = Visibility.Collapsed;

				}
			}

			// IDW DON >XX
			if ((e.Key == Key.NumPad3 && VomitoxinPanel.Visibility == Visibility.Visible) || (e.Key == Key.D3 && VomitoxinPanel.Visibility == Visibility.Visible))
			{
				//Determine which factor they are on
				TextBlock factorLabel = (TextBlock)FactorsPanel.FindName("Label" + currentItemID);
				if (factorLabel.Text == "DON" && !string.IsNullOrWhiteSpace(currentTextBox.Text)) // If the current TextBox in focus is for DON and has a value
				{
					txtBoxDON = onThreeVal;
					IDWValueDON = txtboxGreater;
					if (currentItemID < 18)
					{
						TextBox nextTextBox = (TextBox)FactorsPanel.FindName("TextBox" + (currentItemID + 1));
						nextTextBox.Focus();
					}
					else
					{
						Quantity.Focus();
					}
					e.Handled = true;
					HotkeyPanel.Visibility = Visibility.Visible;
					VomitoxinPanel.Visibility = Visibility.Collapsed;
				}
			}

			// IDW DON <0.5 w/ no boxes checked
			if ((e.Key == Key.NumPad4 && VomitoxinPanel.Visibility == Visibility.Visible) || (e.Key == Key.D4 && VomitoxinPanel.Visibility == Visibility.Visible))
			{
				//Determine which factor they are on
				TextBlock factorLabel = (TextBlock)FactorsPanel.FindName("Label" + currentItemID);
				if (factorLabel.Text == "DON" && !string.IsNullOrWhiteSpace(currentTextBox.Text)) // If the current TextBox in focus is for DON and has a value
				{
					txtBoxDON = onFourVal;
					IDWValueDON = undetectable;
					if (currentItemID < 18)
					{
						TextBox nextTextBox = (TextBox)FactorsPanel.FindName("TextBox" + (currentItemID + 1));
						nextTextBox.Focus();
					}
					else
					{
						Quantity.Focus();
					}
					e.Handled = true;
					HotkeyPanel.Visibility = Visibility.Visible;
					VomitoxinPanel.Visibility = Visibility.Collapsed;
				}
			}
#endregion

			if (e.Key == Key.Right) // Next try using Right arrow to move on to Remarks
			{
				Remarks.Focus();
				e.Handled = true;
			}

			// IDW or CALLENIX 
			if (e.Key == Key.Tab)
			{

				// Determine if we are going into IDW or CALLENIX wet chemistry for DON
				//Determine which factor they are on
				TextBlock factorLabel = (TextBlock)FactorsPanel.FindName("Label" + currentItemID);
				if (factorLabel.Text == "DON" && !string.IsNullOrWhiteSpace(currentTextBox.Text)) // If the current TextBox in focus is for DON and has a value
				{
					HotkeyPanel.Visibility = Visibility.Collapsed;
					VomitoxinPanel.Visibility = Visibility.Visible;
					TextBox DONTextBox = (TextBox)FactorsPanel.FindName("TextBox" + (currentItemID));
					DONTextBox.Focus();
					e.Handled = true;
				}

			}


			// Return opens the DON panel or moves on to the next factor
			if (e.Key == Key.Return)
			{
				//Determine which factor they are on
				TextBlock factorLabel = (TextBlock)FactorsPanel.FindName("Label" + currentItemID);
				if (factorLabel.Text == "DON" && !string.IsNullOrWhiteSpace(currentTextBox.Text)) // If the current TextBox in focus is for DON and has a value
				{
					HotkeyPanel.Visibility = Visibility.Collapsed;
					VomitoxinPanel.Visibility = Visibility.Visible;
					TextBox DONTextBox = (TextBox)FactorsPanel.FindName("TextBox" + (currentItemID));
					DONTextBox.Focus();
				}
				else if (currentItemID == 18)
				{
					// Get the back out of Factors and onto the "Required" tab
					if (certType == "Submitted") {
						Remarks.Focus();
					} else
					{
						Quantity.Focus();
					}
				}
				else // In factor TextBox, do not want to leave because of return (unless DON)
				{

					// currentItemID is incremented before the lookup, so this goes to the next
					// factor. If that box is disabled, one more is skipped without checking it.
					// From factor 17 this would reach 19, which has no box.
					TextBox nextTextBox = (TextBox)FactorsPanel.FindName("TextBox" + ++currentItemID);

					if (nextTextBox.IsEnabled)
					{
						nextTextBox.Focus();
					}
					else // current textbox disabled, try the next one
					{

						nextTextBox = (TextBox)FactorsPanel.FindName("TextBox" + ++currentItemID);
						if (nextTextBox != null)
							nextTextBox.Focus();
						else if (certType == "Submitted")
							Remarks.Focus();
						else
							Quantity.Focus();
					}
				}
			}

			// Down arrow is turned into a Right key press. With a factor box focused that Right
			// press goes to Remarks, because Right is handled above.
			if (e.Key == Key.Down) // Down arrow sends a Right key to the focused textbox
			{
				if (Keyboard.FocusedElement.GetType() == typeof(System.Windows.Controls.TextBox))
				{

					System.Windows.Forms.SendKeys.SendWait("{RIGHT}");
					KeyEventArgs k = new KeyEventArgs(Keyboard.PrimaryDevice, Keyboard.PrimaryDevice.ActiveSource, 0, Key.Right);
					k.RoutedEvent = Keyboard.KeyDownEvent;
					InputManager.Current.ProcessInput(k);
				}
				e.Handled = true;
			}

		}

		private void grainCode_PreviewKeyDown(object sender, KeyEventArgs e)
		{
			if (e.Key == Key.Right)
			{
				TextBox1.Focus();
				e.Handled = true;
			}
			if (e.Key == Key.Return)
			{
				// The lost-focus logic is run by hand because the Return key moves focus here
				// directly.
				grainCode_LostFocus(sender, e);
				TextBox1.Focus();
				e.Handled = true;
			}
			if (e.Key == Key.Down) // Down arrow sends a Right key to the focused textbox
			{
				if (Keyboard.FocusedElement.GetType() == typeof(System.Windows.Controls.TextBox))
				{

					System.Windows.Forms.SendKeys.SendWait("{RIGHT}");
					KeyEventArgs k = new KeyEventArgs(Keyboard.PrimaryDevice, Keyboard.PrimaryDevice.ActiveSource, 0, Key.Right);
					k.RoutedEvent = Keyboard.KeyDownEvent;
					InputManager.Current.ProcessInput(k);
				}
				e.Handled = true;
			}
		}
	}
}
