/*
 * Handles key presses in the certificate page's factor-entry textboxes. Each textbox name ends in
 * a row number, and the Label, UnitLbl and TextBox elements in FactorsPanel with that same number
 * form one row; rows go up to 18. Shift with F1 to F12 hands a configured Factor shortcut to
 * LookUpCAF and then to CreateOdorPopup. Ctrl+F9 on a DON row switches to the vomitoxin panel.
 * Plain F9, F11 and F2 open modal Telerik dialogs, and the code reads the dialogs' controls after
 * ShowDialog returns. The F2 path records row-to-FactorId pairs in factor_textbox_Dictionary and
 * relabels the rows.
 */
#region

using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using BRIROTOR.ContentPages;
using Telerik.Windows.Controls;
using POCO_Entities;
#endregion

namespace BRIROTOR
{
	/// <summary>
	/// Interaction logic for Certificate.xaml
	/// </summary>
	public partial class Certificate : Page
	{

		private void Page_KeyDown(object sender, KeyEventArgs e)
		{
			// The handler assumes that sender is a TextBox. Any other sender makes this cast throw
			// an InvalidCastException before any key is examined.
			TextBox SenderTextbox = (TextBox)sender;

			//// Common keystrokes 
			if (e.Key == Key.F1 && (Keyboard.Modifiers & ModifierKeys.Shift) == ModifierKeys.Shift)
			{

				// Takes the first entry in the global shortcut list whose FunctionKey is 1 and
				// whose Type is "Factor". If no entry matches, or the entry has a null Action, the
				// key does nothing here.
				POCO_Entities.Shortcuts shortcut_item_factor = App.myGlobals.shortcutList.Where(x => x.FunctionKey == 1 && x.Type == "Factor").FirstOrDefault();

				if (shortcut_item_factor != null && shortcut_item_factor.Action != null)
				{
					// Both calls get the same textbox and shortcut, and LookUpCAF runs first. The
					// eleven blocks below repeat this pattern for F2 to F12, changing only the
					// FunctionKey number.
					LookUpCAF(SenderTextbox, shortcut_item_factor);
					CreateOdorPopup(SenderTextbox, shortcut_item_factor);
				}
			}

			if (e.Key == Key.F2 && (Keyboard.Modifiers & ModifierKeys.Shift) == ModifierKeys.Shift)
			{
				POCO_Entities.Shortcuts shortcut_item_factor = App.myGlobals.shortcutList.Where(x => x.FunctionKey == 2 && x.Type == "Factor").FirstOrDefault();

				if (shortcut_item_factor != null && shortcut_item_factor.Action != null)
				{
					LookUpCAF(SenderTextbox, shortcut_item_factor);
					CreateOdorPopup(SenderTextbox, shortcut_item_factor);
				}
			}

			if (e.Key == Key.F3 && (Keyboard.Modifiers & ModifierKeys.Shift) == ModifierKeys.Shift)
			{
				POCO_Entities.Shortcuts shortcut_item_factor = App.myGlobals.shortcutList.Where(x => x.FunctionKey == 3 && x.Type == "Factor").FirstOrDefault();

				if (shortcut_item_factor != null && shortcut_item_factor.Action != null)
				{
					LookUpCAF(SenderTextbox, shortcut_item_factor);
					CreateOdorPopup(SenderTextbox, shortcut_item_factor);
				}
			}

			if (e.Key == Key.F4 && (Keyboard.Modifiers & ModifierKeys.Shift) == ModifierKeys.Shift)
			{
				POCO_Entities.Shortcuts shortcut_item_factor = App.myGlobals.shortcutList.Where(x => x.FunctionKey == 4 && x.Type == "Factor").FirstOrDefault();

				if (shortcut_item_factor != null && shortcut_item_factor.Action != null)
				{
					LookUpCAF(SenderTextbox, shortcut_item_factor);
					CreateOdorPopup(SenderTextbox, shortcut_item_factor);
				}
			}

			if (e.Key == Key.F5 && (Keyboard.Modifiers & ModifierKeys.Shift) == ModifierKeys.Shift)
			{
				POCO_Entities.Shortcuts shortcut_item_factor = App.myGlobals.shortcutList.Where(x => x.FunctionKey == 5 && x.Type == "Factor").FirstOrDefault();

				if (shortcut_item_factor != null && shortcut_item_factor.Action != null)
				{
					LookUpCAF(SenderTextbox, shortcut_item_factor);
					CreateOdorPopup(SenderTextbox, shortcut_item_factor);
				}
			}

			if (e.Key == Key.F6 && (Keyboard.Modifiers & ModifierKeys.Shift) == ModifierKeys.Shift)
			{
				POCO_Entities.Shortcuts shortcut_item_factor = App.myGlobals.shortcutList.Where(x => x.FunctionKey == 6 && x.Type == "Factor").FirstOrDefault();

				if (shortcut_item_factor != null && shortcut_item_factor.Action != null)
				{
					LookUpCAF(SenderTextbox, shortcut_item_factor);
					CreateOdorPopup(SenderTextbox, shortcut_item_factor);
				}
			}

			if (e.Key == Key.F7 && (Keyboard.Modifiers & ModifierKeys.Shift) == ModifierKeys.Shift)
			{
				POCO_Entities.Shortcuts shortcut_item_factor = App.myGlobals.shortcutList.Where(x => x.FunctionKey == 7 && x.Type == "Factor").FirstOrDefault();

				if (shortcut_item_factor != null && shortcut_item_factor.Action != null)
				{
					LookUpCAF(SenderTextbox, shortcut_item_factor);
					CreateOdorPopup(SenderTextbox, shortcut_item_factor);
				}
			}

			if (e.Key == Key.F8 && (Keyboard.Modifiers & ModifierKeys.Shift) == ModifierKeys.Shift)
			{
				POCO_Entities.Shortcuts shortcut_item_factor = App.myGlobals.shortcutList.Where(x => x.FunctionKey == 8 && x.Type == "Factor").FirstOrDefault();

				if (shortcut_item_factor != null && shortcut_item_factor.Action != null)
				{
					LookUpCAF(SenderTextbox, shortcut_item_factor);
					CreateOdorPopup(SenderTextbox, shortcut_item_factor);
				}
			}

			if (e.Key == Key.F9 && (Keyboard.Modifiers & ModifierKeys.Shift) == ModifierKeys.Shift)
			{
				POCO_Entities.Shortcuts shortcut_item_factor = App.myGlobals.shortcutList.Where(x => x.FunctionKey == 9 && x.Type == "Factor").FirstOrDefault();

				if (shortcut_item_factor != null && shortcut_item_factor.Action != null)
				{
					LookUpCAF(SenderTextbox, shortcut_item_factor);
					CreateOdorPopup(SenderTextbox, shortcut_item_factor);
				}
			}

			if (e.Key == Key.F10 && (Keyboard.Modifiers & ModifierKeys.Shift) == ModifierKeys.Shift)
			{
				POCO_Entities.Shortcuts shortcut_item_factor = App.myGlobals.shortcutList.Where(x => x.FunctionKey == 10 && x.Type == "Factor").FirstOrDefault();

				if (shortcut_item_factor != null && shortcut_item_factor.Action != null)
				{
					LookUpCAF(SenderTextbox, shortcut_item_factor);
					CreateOdorPopup(SenderTextbox, shortcut_item_factor);
				}
			}

			if (e.Key == Key.F11 && (Keyboard.Modifiers & ModifierKeys.Shift) == ModifierKeys.Shift)
			{
				POCO_Entities.Shortcuts shortcut_item_factor = App.myGlobals.shortcutList.Where(x => x.FunctionKey == 11 && x.Type == "Factor").FirstOrDefault();

				if (shortcut_item_factor != null && shortcut_item_factor.Action != null)
				{
					LookUpCAF(SenderTextbox, shortcut_item_factor);
					CreateOdorPopup(SenderTextbox, shortcut_item_factor);
				}
			}

			if (e.Key == Key.F12 && (Keyboard.Modifiers & ModifierKeys.Shift) == ModifierKeys.Shift)
			{
				POCO_Entities.Shortcuts shortcut_item_factor = App.myGlobals.shortcutList.Where(x => x.FunctionKey == 12 && x.Type == "Factor").FirstOrDefault();

				if (shortcut_item_factor != null && shortcut_item_factor.Action != null)
				{
					LookUpCAF(SenderTextbox, shortcut_item_factor);
					CreateOdorPopup(SenderTextbox, shortcut_item_factor);
				}
			}

			////Vomitox shortcut F9 Control
			if (e.Key == Key.F9 && (Keyboard.Modifiers & ModifierKeys.Control) == ModifierKeys.Control)
			{
				// The pattern captures the trailing digits of the textbox name. For example,
				// "TextBox7" gives 7, and the code then looks up "Label7". A name without trailing
				// digits gives an empty match, and Convert.ToInt64 throws a FormatException on it.
				string pattern = @"(\d+)$";
				Match match = Regex.Match(SenderTextbox.Name, pattern);
				long Current = Convert.ToInt64(match.Value);
				// FindName returns null when no "Label" element has this number, and the Text read
				// on the next line then throws.
				TextBlock LabelTextBlock = (TextBlock)FactorsPanel.FindName("Label" + Current);
				// The switch happens only when the row's label is exactly "DON" and the row
				// already holds a value. Otherwise Ctrl+F9 falls through to the F9 aflatoxin
				// branch below, because that branch excludes only Shift.
				if (!string.IsNullOrWhiteSpace(LabelTextBlock.Text) && LabelTextBlock.Text == "DON" && !string.IsNullOrWhiteSpace(SenderTextbox.Text))
				{
					HotkeyPanel.Visibility = Visibility.Collapsed;
					VomitoxinPanel.Visibility = Visibility.Visible;
					// Marking the key handled and returning keeps the aflatoxin dialog below from
					// also opening for this press.
					e.Handled = true;
					return;
				}
			}

			if (e.IsDown)
			{

				if(e.Key != Key.LeftShift || e.Key != Key.RightShift)
				{

                    // This parse runs on every key down, not only on the hotkeys. Every textbox
                    // wired to this handler therefore needs a name ending in its row number.
                    string pattern = @"(\d+)$";
				    Match match = Regex.Match(SenderTextbox.Name, pattern);
				    long Current = Convert.ToInt64(match.Value);
				    TextBlock LabelTextBlock = (TextBlock)FactorsPanel.FindName("Label" + Current);

				    ////Aflatoxin Remarks popup functionality
				    if (e.Key == Key.F9 && (Keyboard.Modifiers & ModifierKeys.Shift) != ModifierKeys.Shift && !string.IsNullOrWhiteSpace(LabelTextBlock.Text))
				    {
						// Pre-selects the company's configured aflatoxin kit in KitComboBox. When
						// the company has no kit configured, savedValue starts as null.
						string savedValue = "";
						if (App.myGlobals.currentCompanyConfig.InspectionCompany.AflatoxinKit != null) 
						{ 
							KitComboBox.Text = App.myGlobals.currentCompanyConfig.InspectionCompany.AflatoxinKit; 
							savedValue = KitComboBox.Text;
						}
						else { savedValue = null; }
						// A new window is built on each press, and aflaKitPopup_Closed is attached
						// to that new instance.
						aflaKitPopup = new Telerik.Windows.Controls.RadWindow();

						aflaKitPopup.VerticalAlignment = VerticalAlignment.Center;
						aflaKitPopup.HorizontalAlignment = HorizontalAlignment.Center;
						aflaKitPopup.Header = "Aflatoxin Kit Selection";
						RadAflatoxinKitPopup.Visibility = Visibility.Visible;
						aflaKitPopup.Content = RadAflatoxinKitPopup;
						aflaKitPopup.Closed += aflaKitPopup_Closed;
						aflaKitPopup.Owner = App.myGlobals.BRIROTORMainWindow;

						aflaKitPopup.WindowStartupLocation = WindowStartupLocation.CenterOwner;
						// ShowDialog blocks until the kit window closes, so everything below runs
						// only after a kit has been dealt with.
						aflaKitPopup.ShowDialog();

						// The kit is re-read from the company config after the dialog returns. The
						// remark filter therefore uses whatever value the config holds at this
						// point, not the value shown before the dialog opened.
						savedValue = App.myGlobals.currentCompanyConfig.InspectionCompany.AflatoxinKit;

						// The grid lists remarks for the selected kit first, followed by every
						// remark whose TestMethod is "Optional".
						List<AflatoxinRemarks> kitRemarks = App.myGlobals.aflatoxinRemarksList.Where(x => x.TestKit == savedValue).ToList();
						List<AflatoxinRemarks> optionalRemarks = App.myGlobals.aflatoxinRemarksList.Where(x => x.TestMethod == "Optional").ToList();
						kitRemarks.AddRange(optionalRemarks.ToList());

						AflatoxinGrid.ItemsSource = kitRemarks;

						aflaPopup = new Telerik.Windows.Controls.RadWindow();

						aflaPopup.VerticalAlignment = VerticalAlignment.Center;
						aflaPopup.HorizontalAlignment = HorizontalAlignment.Center;
						aflaPopup.Header = "Aflatoxin Certification";
						RadAflatoxinPopup.Visibility = Visibility.Visible;
						aflaPopup.Content = RadAflatoxinPopup;
						aflaPopup.Closed += aflaPopup_Closed;
						aflaPopup.Owner = App.myGlobals.BRIROTORMainWindow;

						aflaPopup.WindowStartupLocation = WindowStartupLocation.CenterOwner;
						// Disabling CanClose removes the header close button, so the certification
						// window has to be dismissed through its own content. NoResize keeps it at
						// its laid-out size.
						aflaPopup.CanClose = false;
						aflaPopup.ResizeMode = ResizeMode.NoResize;
						// The grid is focused before ShowDialog because ShowDialog does not return
						// until the window closes.
						AflatoxinGrid.Focus();
						aflaPopup.ShowDialog();
						e.Handled = true;
						return;
				    }

					//// OdorYesNo popup functionality
					if (e.Key == Key.F11 && (Keyboard.Modifiers & ModifierKeys.Shift) != ModifierKeys.Shift)
					{
						// When the yes/no combo has text, it is restored from
						// odorComboBoxYesNoLblSelectedPublic. Otherwise the odor combo is reset to
						// "None".
						if (odorComboBoxYesNo.Text != "")
						{
							odorComboBoxYesNo.Text = odorComboBoxYesNoLblSelectedPublic;
						}
						else
						{
							OdorComboBox.Text = "None";
						}
						TextBox OdorTextBox = (TextBox)FactorsPanel.FindName("TextBox" + Current);
						// With no odor selected, the combo text falls back to odorRemarks. With a
						// selection on an ODOR row, the text is mapped to a code.
						if (OdorComboBox.SelectedValue == null)
						{
							OdorComboBox.Text = odorRemarks;
						}
						else if (LabelTextBlock.Text == "ODOR")
						{
							// The comparison is lower-cased, so case does not matter. Sour maps to
							// 1, musty to 2, commercially objectionable foreign odor to 3 and none
							// to 0. Any other text leaves the row unchanged. The code is also kept
							// in odorTextValue.
							switch (OdorComboBox.Text.ToString().ToLower())
							{
								case "sour":
									OdorTextBox.IsEnabled = true;
									OdorTextBox.Text = "1";
									odorTextValue = OdorTextBox.Text;
									break;

								case "musty":
									OdorTextBox.Text = "2";
									odorTextValue = OdorTextBox.Text;
									OdorTextBox.IsEnabled = true;
									break;

								case "commercially objectionable foreign odor":
									OdorTextBox.Text = "3";
									odorTextValue = OdorTextBox.Text;
									OdorTextBox.IsEnabled = true;
									break;

								case "none":
									OdorTextBox.Text = "0";
									odorTextValue = OdorTextBox.Text;
									OdorTextBox.IsEnabled = true;
									break;
							}
						}

						// Only the ODOR row may open the odor dialog. This mapping uses the
						// combo's value from before the dialog opens, and this branch does not
						// read the combo again after ShowDialog returns.
						if (LabelTextBlock.Text == "ODOR")
						{
							OdorComboBox.IsTabStop = true;
							OdorComboBox.Focus();
							OdorComboBox.IsHighlighted = true;

							odorPopup = new Telerik.Windows.Controls.RadWindow();
							odorPopup.Height = 144;

							odorPopup.VerticalAlignment = VerticalAlignment.Center;
							odorPopup.HorizontalAlignment = HorizontalAlignment.Center;
							odorPopup.Header = "Odor Selection";
							odorPopup.Margin = new Thickness(0);
							odorPopup.Width = 283;
							RadOdorPopup.Visibility = Visibility.Visible;
							odorPopup.Content = RadOdorPopup;
							odorPopup.Closed += odorPopup_Closed;
							odorPopup.Owner = App.myGlobals.BRIROTORMainWindow;
							odorPopup.WindowStartupLocation = WindowStartupLocation.CenterOwner;
							odorPopup.ShowDialog();
						}
						else
						{
							// On any other row, F11 shows a warning that points the user to the F2
							// factor entry.
							RadWindow.Alert(new DialogParameters
											{
												Header = "F11 Function Key Not Allowed",
												Closed = OnConfirmCloseODORAlert,
												Owner = App.myGlobals.BRIROTORMainWindow,
												DialogStartupLocation = WindowStartupLocation.CenterOwner,
												Content = "Please select ODOR using the F2 Factor Entry function key.   ||   F11 is only used to change the value of ODOR.",
												OkButtonContent = "Ok",
												Theme = new Windows7Theme()
											});
						}
					}

					//// F2 Factor Popup functionality
					if (e.Key == Key.F2 && (Keyboard.Modifiers & ModifierKeys.Shift) != ModifierKeys.Shift)
					{
					    BRIROTOR.ContentPages.popupFactors ps;

					    // For unofficial certificates and imported inspections, the factor popup
					    // is built from the current map alone. For all other cases it needs a
					    // grain selection.
					    if (certType.ToLower() == "unofficial" || App.myGlobals.currentInspection.IsImported == true)
					    {
						    ps = new BRIROTOR.ContentPages.popupFactors(factor_textbox_Dictionary);
					    }
					    else
					    {
						    // If no commodity, class or subclass is selected, the user is alerted
						    // and the key is consumed without opening the popup.
						    if (CommodityComboBox.SelectedValue == null && ClassComboBox.SelectedValue == null && SubclassComboBox.SelectedValue == null)
						    {
							    RadWindow.Alert(new DialogParameters
							    {
								    Content = "Please make sure a grain is selected.",
								    Owner = App.myGlobals.BRIROTORMainWindow,
								    DialogStartupLocation = WindowStartupLocation.CenterOwner

							    });

							    e.Handled = true;
							    return;
						    }

						    // The most specific selection wins: subclass is checked first, then
						    // class, then commodity.
						    if (SubclassComboBox.SelectedValue != null)
						    {
							    long identifier = Convert.ToInt64(SubclassComboBox.SelectedValue);
							    Subclass subclass = App.myGlobals.subclassList.Where(x => x.SubclassId == identifier).FirstOrDefault();
							    ps = new BRIROTOR.ContentPages.popupFactors(subclass, factor_textbox_Dictionary);
						    }
						    else if (ClassComboBox.SelectedValue != null)
						    {
							    long identifier = Convert.ToInt64(ClassComboBox.SelectedValue);
							    Class grainClass = App.myGlobals.classList.Where(x => x.ClassId == identifier).FirstOrDefault();
							    ps = new BRIROTOR.ContentPages.popupFactors(grainClass, factor_textbox_Dictionary);
						    }
						    else
						    {
							    long identifier = Convert.ToInt64(CommodityComboBox.SelectedValue);
							    Commodity commodity = App.myGlobals.commodityList.Where(x => x.CommodityId == identifier).FirstOrDefault();
							    ps = new BRIROTOR.ContentPages.popupFactors(commodity, factor_textbox_Dictionary);
						    }
					    }
					    ps.Owner = App.myGlobals.BRIROTORMainWindow;
					    ps.WindowStartupLocation = WindowStartupLocation.CenterOwner;
					    // The popup is modal. Its chosen factors are read only after it closes.
					    ps.ShowDialog();
					    e.Handled = true;

					    // The same test as above decides which result list is read:
					    // selectedFactors for the unofficial or imported path, selectedCAFs for
					    // all others.
					    if (certType.ToLower() == "unofficial" || App.myGlobals.currentInspection.IsImported == true)
					    {
						    if (ps.selectedFactors.Count > 0)
						    {
							    // A non-empty selection rebuilds the map from row 1 in selection
							    // order, so the sender's row number no longer matters here. An
							    // empty selection leaves the existing map and labels untouched.
							    Current = 1;

							    factor_textbox_Dictionary.Clear();

							    foreach (POCO_Entities.Factor factor in ps.selectedFactors)
							    {
								    // Only the first 18 selected factors get a row. Current still
								    // counts past 18 for the rest.
								    if (Current <= 18)
								    {
									    // StarLink is asked for before its row is labelled.
									    // The row is then set from the popup's answer.
									    if (factor.FactorId == (long)FactorValueId.StarLink)
									    {
                                            string starLinkValue = "";
                                            string starLinkResult = "";

                                            // StarlinkRemark holds "name,result", the same format
                                            // rebuilt below. A remark without a comma makes the
                                            // [1] index throw.
                                            if (!string.IsNullOrWhiteSpace(this.StarlinkRemark)) 
                                            {
                                                string[] starLinkValues = this.StarlinkRemark.Split(',');
                                                starLinkValue = starLinkValues[0]; 
                                                starLinkResult = starLinkValues[1];
                                            }

                                            // The saved StarLink name is restored if there is one.
                                            // Otherwise the combo falls back to its first item.
                                            if(!string.IsNullOrWhiteSpace(starLinkValue)) { StarlinkComboBox.Text = starLinkValue; }
                                            else 
                                            {
                                                StarlinkComboBox.SelectedIndex = 0;
                                            }

                                            if (!string.IsNullOrWhiteSpace(starLinkResult))
                                            {
                                                PosNegComboBox.Text = starLinkResult;
                                            }

                                            StarlinkComboBox.IsTabStop = true;
										    StarlinkComboBox.Focus();
										    StarlinkComboBox.IsHighlighted = true;
										    this.starlinkPopup = new Telerik.Windows.Controls.RadWindow();
										    this.starlinkPopup.Height = 144;

										    this.starlinkPopup.VerticalAlignment = VerticalAlignment.Center;
										    this.starlinkPopup.HorizontalAlignment = HorizontalAlignment.Center;
										    this.starlinkPopup.Header = "StarLink Selection";
										    this.starlinkPopup.Margin = new Thickness(0);
										    this.starlinkPopup.Width = 283;
										    StarlinkPopupPanel.Visibility = Visibility.Visible;
										    this.starlinkPopup.Content = StarlinkPopupPanel;
										    this.starlinkPopup.Closed += starlinkPopup_Closed;
										    this.starlinkPopup.Owner = App.myGlobals.BRIROTORMainWindow;
										    this.starlinkPopup.WindowStartupLocation = WindowStartupLocation.CenterOwner;
										    this.starlinkPopup.ShowDialog();
										    TextBox starlinkFactorTextbox = (TextBox)this.FactorsPanel.FindName("TextBox" + Current);
										    TextBlock starlinkLabelTextblock = (TextBlock)this.FactorsPanel.FindName("Label" + Current);
										    // The row is set only if a StarLink value is chosen
										    // when the modal dialog closes.
										    if (this.StarlinkComboBox.SelectedValue != null)
										    {
											    // Removing the handler before adding it keeps
											    // starlinkGotFocus attached just once, even when
											    // StarLink is chosen again.
											    starlinkFactorTextbox.GotFocus -= new RoutedEventHandler(starlinkGotFocus);
											    starlinkFactorTextbox.GotFocus += new RoutedEventHandler(starlinkGotFocus);
											    if (starlinkLabelTextblock != null)
											    {
												    // The "STLK" label is replaced a few lines below by
												    // the factor's abbreviation whenever the factor is
												    // newly added to the map.
												    starlinkLabelTextblock.Text = "STLK";
											    }
											    // "Positive" stores 1. Any other result, including
											    // an empty one, stores 0.
											    if (this.PosNegComboBox.Text == "Positive")
											    {
												    starlinkFactorTextbox.Text = "1";
											    }
											    else
											    {
												    starlinkFactorTextbox.Text = "0";
											    }
											    // Saves the answer back in the same "name,result"
											    // form that is split above.
											    StarlinkRemark = this.StarlinkComboBox.Text + "," + this.PosNegComboBox.Text;
										    }
									    }

									    // Textbox and Label amount of rows in UI are limited to only 18

									    if (!factor_textbox_Dictionary.ContainsValue(factor.FactorId))	// To prevent to Factor mapping data from being duplicated
									    {
										    factor_textbox_Dictionary.Add(Current, factor.FactorId);

                                            TextBlock labelTextblock = (TextBlock)this.FactorsPanel.FindName("Label" + Current.ToString().Trim());
										    labelTextblock.Text = factor.Abbreviation;
										    labelTextblock.ToolTip = factor.Name;

                                            TextBlock unitTextblock = (TextBlock)this.FactorsPanel.FindName("UnitLbl" + Current.ToString().Trim());
										    // This path has no unit data, so the row's unit label
										    // is cleared.
										    unitTextblock.Text = ""; 
									    }
								    }

								    // On this path the odor code is written after the dialog
								    // returns, using the same mapping as the F11 branch.
								    if (factor.FactorId == (long)FactorValueId.Odor && Current <= 18)
								    {
									    this.OdorComboBox.Text = "None";
									    this.OdorComboBox.IsTabStop = true;
									    this.OdorComboBox.Focus();
									    this.OdorComboBox.IsHighlighted = true;
									    this.odorPopup = new Telerik.Windows.Controls.RadWindow();
									    this.odorPopup.Height = 144;

									    this.odorPopup.VerticalAlignment = VerticalAlignment.Center;
									    this.odorPopup.HorizontalAlignment = HorizontalAlignment.Center;
									    this.odorPopup.Header = "Odor Selection";
									    this.odorPopup.Margin = new Thickness(0);
									    this.odorPopup.Width = 283;
									    RadOdorPopup.Visibility = Visibility.Visible;
									    this.odorPopup.Content = RadOdorPopup;
									    this.odorPopup.Closed += odorPopup_Closed;
									    this.odorPopup.Owner = App.myGlobals.BRIROTORMainWindow;
									    this.odorPopup.WindowStartupLocation = WindowStartupLocation.CenterOwner;
									    this.odorPopup.ShowDialog();
									    TextBox odorFactorTextbox = (TextBox)this.FactorsPanel.FindName("TextBox" + Current);
									    if (this.OdorComboBox.SelectedValue != null)
									    {
										    switch (this.OdorComboBox.Text.ToString().ToLower())
										    {
											    case "sour":
												    odorFactorTextbox.IsEnabled = true;
												    odorFactorTextbox.Text = "1";
												    odorTextValue = odorFactorTextbox.Text;
												    break;

											    case "musty":
												    odorFactorTextbox.Text = "2";
												    odorTextValue = odorFactorTextbox.Text;
												    odorFactorTextbox.IsEnabled = true;
												    break;

											    case "commercially objectionable foreign odor":
												    odorFactorTextbox.Text = "3";
												    odorTextValue = odorFactorTextbox.Text;
												    odorFactorTextbox.IsEnabled = true;
												    break;

											    case "none":
												    odorFactorTextbox.Text = "0";
												    odorTextValue = odorFactorTextbox.Text;
												    odorFactorTextbox.IsEnabled = true;
												    break;
										    }
									    }
								    }

								    // Advances once per selected factor, whether or not that
								    // factor got a row.
								    Current++;
							    }
						    }
					    }
					    else	// Factors popup received List<CommodityAnalyticalFactor> selectedCAFs, which are being populated here and add a restriction of only allowing 18 factors
					    {
						    // Unlike the path above, the map is neither cleared nor reset. New
						    // factors fill free rows starting at the sender's row. For example,
						    // with the sender on row 3 and rows 3 and 4 already mapped, the first
						    // new factor lands on row 5.
						    if (ps.selectedCAFs.Count > 0)
						    {
							    foreach (POCO_Entities.CommodityAnalyticalFactor commAnalyticFactor in ps.selectedCAFs)
							    {
								    if (Current <= 18)
								    {

									    // Rows that already hold a factor are skipped. Current can
									    // end at 19, which the checks below then reject.
									    while (this.factor_textbox_Dictionary.ContainsKey(Current) && Current <= 18)
									    {
										    Current++;
									    }

									    // Odor gets its dialog before its row is mapped. The code
									    // is written into the row that the next block will label.
									    if (commAnalyticFactor.FactorId == (long)FactorValueId.Odor && Current <= 18)
									    {
										    this.OdorComboBox.Text = "None";
										    this.OdorComboBox.IsTabStop = true;
										    this.OdorComboBox.Focus();
										    this.OdorComboBox.IsHighlighted = true;
										    this.odorPopup = new Telerik.Windows.Controls.RadWindow();
										    this.odorPopup.Height = 144;

										    this.odorPopup.VerticalAlignment = VerticalAlignment.Center;
										    this.odorPopup.HorizontalAlignment = HorizontalAlignment.Center;
										    this.odorPopup.Header = "Odor Selection";
										    this.odorPopup.Margin = new Thickness(0);
										    this.odorPopup.Width = 283;
										    RadOdorPopup.Visibility = Visibility.Visible;
										    this.odorPopup.Content = RadOdorPopup;
										    this.odorPopup.Closed += odorPopup_Closed;
										    this.odorPopup.Owner = App.myGlobals.BRIROTORMainWindow;
										    this.odorPopup.WindowStartupLocation = WindowStartupLocation.CenterOwner;
										    this.odorPopup.ShowDialog();
										    TextBox OdorFactorTextbox = (TextBox)this.FactorsPanel.FindName("TextBox" + Current);

										    if (this.OdorComboBox.SelectedValue != null)
										    {
											    switch (this.OdorComboBox.Text.ToString().ToLower())
											    {
												    case "sour":
													    OdorFactorTextbox.IsEnabled = true;
													    OdorFactorTextbox.Text = "1";
													    odorTextValue = OdorFactorTextbox.Text;
													    break;

												    case "musty":
													    OdorFactorTextbox.Text = "2";
													    odorTextValue = OdorFactorTextbox.Text;
													    OdorFactorTextbox.IsEnabled = true;
													    break;

												    case "commercially objectionable foreign odor":
													    OdorFactorTextbox.Text = "3";
													    odorTextValue = OdorFactorTextbox.Text;
													    OdorFactorTextbox.IsEnabled = true;
													    break;

												    case "none":
													    OdorFactorTextbox.Text = "0";
													    odorTextValue = OdorFactorTextbox.Text;
													    OdorFactorTextbox.IsEnabled = true;
													    break;
											    }
										    }
									    }

									    // Textbox and Label amount of rows in UI are limited to only 18
									    if (Current <= 18 && !factor_textbox_Dictionary.ContainsValue(commAnalyticFactor.FactorId))	// To prevent to Factor mapping data from being duplicated
									    {
										    factor_textbox_Dictionary.Add(Current, commAnalyticFactor.FactorId);	//	factor mapping values are stored in the Dictionary to be used later during the db save operation.

										    TextBlock lbl = (TextBlock)this.FactorsPanel.FindName("Label" + Current.ToString().Trim());
										    lbl.Text = commAnalyticFactor.Factor.Abbreviation;
										    lbl.ToolTip = commAnalyticFactor.Factor.Name;
										    TextBlock unitLbl = (TextBlock)this.FactorsPanel.FindName("UnitLbl" + Current.ToString().Trim());
										    // This path takes its unit abbreviation from the
										    // commodity factor itself.
										    unitLbl.Text = commAnalyticFactor.UnitsAbbreviation;

										    // After an odor factor is mapped, focus moves to the
										    // next row. If FindName finds no next textbox, focus
										    // stays where it is.
										    if (commAnalyticFactor.FactorId == (long)FactorValueId.Odor)
										    {
											    TextBox nextRowTextbox = (TextBox)this.FactorsPanel.FindName("TextBox" + (Current + 1));
											    if (nextRowTextbox != null) { nextRowTextbox.Focus(); }
											    e.Handled = true;
										    }
									    }
								    }

								    // Right after a factor is added, it is already in the map, so
								    // Current does not advance here; the skip loop moves past the
								    // taken row on the next factor. Current advances here only for
								    // a factor that got no row and is absent from the map. A
								    // factor already mapped elsewhere neither moves Current nor
								    // gets a row.
								    if (!factor_textbox_Dictionary.ContainsValue(commAnalyticFactor.FactorId))
								    {
									    Current++;
								    }

							    }
						    }
					    }
				    }

				}

				//// Vomitoxin Hot-Key functionality
				if (e.Key == Key.F11)
				{
					string pattern = @"(\d+)$";
					Match match = Regex.Match(SenderTextbox.Name, pattern);
					long Current = Convert.ToInt64(match.Value);
					// Focus moves to the textbox numbered one past the sender's row. If no textbox
					// has that number, FindName returns null and focus stays put.
					TextBox nextRowTextbox = (TextBox)this.FactorsPanel.FindName("TextBox" + (Current + 1));
					if (nextRowTextbox != null) { nextRowTextbox.Focus(); }
					e.Handled = true;
				}
			}
		}

	}
}
