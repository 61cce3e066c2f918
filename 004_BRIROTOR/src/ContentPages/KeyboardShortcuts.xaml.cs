/*
 * Shows twelve numbered shortcut rows, each pairing a factor combo box with a remark combo box,
 * using the shared lists held in App.myGlobals. The constructor fills and preselects every box
 * first, then, for a read-only view, disables them and hides the save and print buttons. Stored
 * shortcuts are matched to rows by the trailing digits of their Shortcut text. Saving sends one
 * Factor record and one Remark record per row to the WCF service, creating them when the cached
 * list is empty and otherwise updating the cached entries. It then replaces the cached list with a
 * fresh copy from the service.
 */
using System;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using Telerik.Windows.Controls;
using POCO_Entities;
using System.Text.RegularExpressions;

namespace BRIROTOR.ContentPages
{
    /// <summary>
    /// This page will display the keyboard shortcuts in a table format. In the value column, will be factors and remarks which are 
    /// configurable by the user.
    /// </summary>
    public partial class KeyboardShortcuts : Page
    {
        #region Constructors
        /// <summary>
        /// Constructor
        /// </summary>
        public KeyboardShortcuts(bool isEditable)
        {
            // Must run first: the named controls that FindName looks up below exist only after the
            // XAML is loaded.
            this.InitializeComponent();

            // Filling happens before disabling, so a read-only page still shows the user's saved
            // selections.
            PopulateComboBoxes();

            if (isEditable == false)
            {

                // Rows are numbered 1 to 12 and matched to controls named BlankComboBox1 to
                // BlankComboBox12 and RemarkComboBox1 to RemarkComboBox12; FindName returns null
                // for a missing name, so the next assignment would throw.
                for (int x = 1; x <= 12; x++)
                {
                    // disable combo boxes
                    RadComboBox boxTemp = (RadComboBox)ShortcutPanel.FindName("BlankComboBox" + x);
                    boxTemp.IsEnabled = isEditable;

                    RadComboBox remarkTemp = (RadComboBox)ShortcutPanel.FindName("RemarkComboBox" + x);
                    remarkTemp.IsEnabled = isEditable;
                }

                // hide save button
                SaveBtn.Visibility = Visibility.Collapsed;

                // hide print button
                PrintBtn.Visibility = Visibility.Collapsed;
            }
        }
        #endregion

        #region Populate Combo Boxes
        /// <summary>
        /// For each row, sets the item lists of both boxes and selects the stored factor and remark
        /// for that row, if any.
        /// </summary>
        public void PopulateComboBoxes()
        {
            
            for (int x = 1; x <= 12; x++)
            {
                // set the comboboxes factor ddl
                RadComboBox boxTemp = (RadComboBox)ShortcutPanel.FindName("BlankComboBox" + x);
                boxTemp.ItemsSource = App.myGlobals.factorList;

                // Captures the digits at the end of a Shortcut text, so text ending in "12" maps
                // to row 12; text with no trailing digits makes the conversion below throw.
                string pattern = "(\\d+)$";
                Match m;
                long number;

                // pre-load factor combobox
                foreach(POCO_Entities.Shortcuts item in App.myGlobals.shortcutList)
                {
                    m = Regex.Match(item.Shortcut, pattern);
                    number = Convert.ToInt64(m.Value);

                    // Only the first Factor entry for this row is used, because the loop breaks
                    // once one is applied.
                    if (number == x)
                    {
                        if(item.Type == "Factor")
                        {
                            boxTemp.SelectedValue = item.FactorId;
                            break;
                        }
                    }
                }

                // set the comboxes remark ddl
                RadComboBox remarkTemp = (RadComboBox)ShortcutPanel.FindName("RemarkComboBox" + x);
                // Remarks are offered in alphabetical order of their Remark text.
                remarkTemp.ItemsSource = App.myGlobals.remarksShortcutList.OrderBy(z => z.Remark);

                foreach (POCO_Entities.Shortcuts item in App.myGlobals.shortcutList)
                {
                    m = Regex.Match(item.Shortcut, pattern);
                    number = Convert.ToInt64(m.Value);

                    if (number == x)
                    {
                        if (item.Type == "Remark")
                        {
                            remarkTemp.SelectedValue = item.RemarkKeywordId;
                            break;
                        }
                    }
                }

            }
            
        }
        #endregion

        #region Event Methods

        #region SaveBtn
        /// <summary>
        /// Writes all twelve rows to the service, two records per row, then reloads the cached list
        /// so later edits start from the stored state.
        /// </summary>
        private void SaveBtn_Click(object sender, RoutedEventArgs e)
        {
            for (int x = 1; x <= 12; x++)
            {
                // get the current combobox
                RadComboBox boxTemp =  (RadComboBox)ShortcutPanel.FindName("BlankComboBox" + x);
                
                // if this is the first time the user has edited this file - there are no lines in the DB
                if(App.myGlobals.shortcutList.Count == 0)
                {
                    // The new objects are never added to the cached list, so it stays empty for
                    // the whole loop and every row takes this creation branch.
                    Shortcuts shortcutTemp = new Shortcuts();
                    // Convert.ToInt64 turns a null SelectedValue, meaning nothing picked, into 0,
                    // which the next check stores as null instead.
                    shortcutTemp.FactorId = Convert.ToInt64(boxTemp.SelectedValue);

                    // if no factor was selected, leave it as null
                    var tempVal = shortcutTemp.FactorId as long?;
                    if (tempVal == 0 && tempVal != null)
                        shortcutTemp.FactorId = null;

                    shortcutTemp.Type = "Factor";
                    shortcutTemp.UserId = App.myGlobals.currentUser.UserId;
                    // The label text becomes the Shortcut value, which PopulateComboBoxes later
                    // parses, so each label must end with its row number for its selection to be
                    // restored.
                    shortcutTemp.Shortcut = ((Label)ShortcutPanel.FindName("BlankLabel" + x)).Content.ToString();
                    shortcutTemp.Action = boxTemp.Text;
                    // FunctionKey holds the row number; the update branch finds the cached entries
                    // by this value together with Type.
                    shortcutTemp.FunctionKey = Convert.ToInt64(x);

                    try
                    {
                        // On failure the method returns at once, so rows sent earlier stay saved
                        // while the rest are skipped and the cached list is not reloaded.
                        shortcutTemp.ShortcutId = App.WCFClient.SaveShortcuts(shortcutTemp, App.myGlobals.session.ActiveSessionId);
                    }
                    catch
                    {
                        RadWindow.Alert(new DialogParameters { Content = "Internet connection lost - shortcuts not saved.", Owner = App.myGlobals.BRIROTORMainWindow, DialogStartupLocation = WindowStartupLocation.CenterOwner });
                        return;
                    }

                    // get the current combobox
                    RadComboBox remarkTemp = (RadComboBox)ShortcutPanel.FindName("RemarkComboBox" + x);

                    Shortcuts shortcutTempRemark = new Shortcuts();
                    // Remark ids go through Convert.ToInt32, with the same null to 0 to null
                    // handling as the factor id.
                    shortcutTempRemark.RemarkKeywordId = Convert.ToInt32(remarkTemp.SelectedValue);

                    // if no remark was selected, leave it as null
                    var tempValRemark = shortcutTempRemark.RemarkKeywordId;
                    if (tempValRemark == 0 && tempValRemark != null)
                        shortcutTempRemark.RemarkKeywordId = null;

                    shortcutTempRemark.Type = "Remark";
                    shortcutTempRemark.UserId = App.myGlobals.currentUser.UserId;
                    shortcutTempRemark.Shortcut = ((Label)ShortcutPanel.FindName("RemarkLabel" + x)).Content.ToString();
                    shortcutTempRemark.Action = remarkTemp.Text;
                    shortcutTempRemark.FunctionKey = Convert.ToInt64(x);

                    try
                    {
                        shortcutTempRemark.ShortcutId = App.WCFClient.SaveShortcuts(shortcutTempRemark, App.myGlobals.session.ActiveSessionId);
                    }
                    catch
                    {
                        RadWindow.Alert(new DialogParameters { Content = "Internet connection lost - shortcuts not saved.", Owner = App.myGlobals.BRIROTORMainWindow, DialogStartupLocation = WindowStartupLocation.CenterOwner });
                        return;
                    }

                }
                else // we are updating an existing entry
                {
                    // SingleOrDefault throws if two cached entries share this key and returns null
                    // if there is none, in which case the assignment below throws.
                    var item = App.myGlobals.shortcutList.Where(z => z.FunctionKey == x && z.Type == "Factor").SingleOrDefault();

                    // The cached object is changed in place, so the in-memory list reflects the
                    // edit even before the reload.
                    item.FactorId = Convert.ToInt64(boxTemp.SelectedValue);

                    // if no factor was selected, leave it as null
                    var tempVal = item.FactorId as long?;
                    if (tempVal == 0 && tempVal != null)
                        item.FactorId = null;

                    item.Type = "Factor";
                    item.UserId = App.myGlobals.currentUser.UserId;
                    item.Shortcut = ((Label)ShortcutPanel.FindName("BlankLabel" + x)).Content.ToString();
                    item.Action = boxTemp.Text;
                    item.FunctionKey = Convert.ToInt64(x);

                    try
                    {
                        item.ShortcutId = App.WCFClient.SaveShortcuts(item, App.myGlobals.session.ActiveSessionId);
                    }
                    catch
                    {
                        RadWindow.Alert(new DialogParameters { Content = "Internet connection lost - shortcuts not saved.", Owner = App.myGlobals.BRIROTORMainWindow, DialogStartupLocation = WindowStartupLocation.CenterOwner });
                        return;
                    }


                    RadComboBox remarkTemp = (RadComboBox)ShortcutPanel.FindName("RemarkComboBox" + x);

                    // Looks up the row's Remark entry by the same FunctionKey and Type rule as the
                    // factor entry.
                    var itemRemark = App.myGlobals.shortcutList.Where(z => z.FunctionKey == x && z.Type == "Remark").SingleOrDefault();

                    itemRemark.RemarkKeywordId = Convert.ToInt32(remarkTemp.SelectedValue);

                    // if no remark was selected, leave it as null
                    var tempValRemark = itemRemark.RemarkKeywordId;
                    if (tempValRemark == 0 && tempValRemark != null)
                        itemRemark.RemarkKeywordId = null;

                    itemRemark.Type = "Remark";
                    itemRemark.UserId = App.myGlobals.currentUser.UserId;
                    itemRemark.Shortcut = ((Label)ShortcutPanel.FindName("RemarkLabel" + x)).Content.ToString();
                    itemRemark.Action = remarkTemp.Text;
                    itemRemark.FunctionKey = Convert.ToInt64(x);

                    try
                    {
                        itemRemark.ShortcutId = App.WCFClient.SaveShortcuts(itemRemark, App.myGlobals.session.ActiveSessionId);
                    }
                    catch
                    {
                        RadWindow.Alert(new DialogParameters { Content = "Internet connection lost - shortcuts not saved.", Owner = App.myGlobals.BRIROTORMainWindow, DialogStartupLocation = WindowStartupLocation.CenterOwner });
                        return;
                    }
                }
                
            }

            // Clear runs before the reload; if the reload fails, the cleared list stays empty and
            // the next save takes the creation branch.
            App.myGlobals.shortcutList.Clear();

            try
            {
                App.myGlobals.shortcutList = App.WCFClient.getShortcutsForUser(App.myGlobals.currentUser.UserId, App.myGlobals.session.ActiveSessionId);
            }
            catch
            {
                RadWindow.Alert(new DialogParameters { Content = "Internet connection lost - shortcuts not saved.", Owner = App.myGlobals.BRIROTORMainWindow, DialogStartupLocation = WindowStartupLocation.CenterOwner });
                return;
            }

            // The success message appears only after every row was sent and the reload succeeded.
            RadWindow.Alert(new DialogParameters { Content = "Keyboard Shortcuts Saved", Owner = App.myGlobals.BRIROTORMainWindow, DialogStartupLocation = WindowStartupLocation.CenterOwner });
        }
        #endregion

        #region PrintBtn
        private void PrintBtn_Click(object sender, RoutedEventArgs e)
        {
            // PrintVisual is called without ShowDialog, so the panel is printed to the dialog's
            // default print queue with no printer choice shown.
            System.Windows.Controls.PrintDialog pDialog = new System.Windows.Controls.PrintDialog();
            pDialog.PrintVisual(KeyboardShortcutsPanel, "Keyboard Shortcuts");
        }
        #endregion

        #endregion
    }
}
