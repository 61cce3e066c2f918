/*
 * Handles the main window's tree and toolbar actions. Tree item handlers take the trailing digits
 * of an item's name as an inspection id, look it up in App.myGlobals.inspectionList, and show it
 * in ContentFrame. Five named certificate types open a WeightCertificate page; all others open a
 * Certificate page, which is kept in ProofedCertificate. Focus handlers show a progress window
 * when the window is idle, then queue Refresh on the thread pool. Deleting goes through a
 * confirmation dialog whose Closed callback batch-deletes the inspection behind each checked leaf
 * node.
 */
using System;
using System.Linq;
using System.Text.RegularExpressions;
using System.Threading;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Navigation;
using Telerik.Windows.Controls;
using POCO_Entities;
using BRIROTOR.ContentPages;
namespace BRIROTOR
{
    /// <summary>
    /// Interaction logic for MainWindow.xaml
    /// </summary>
    public partial class MainWindow : Window
    {
        //This function checks to see if the current certificate page is a Certificate page.  If it is, it sets a flag so that 
        //we can determine the settings to disable on the button bar.
        private void DetermineContentFrameContent()
        {
            if (ContentFrame.Content is Certificate)
            {
                isCertificatePageLoaded = true;
            }
            else
            {
                isCertificatePageLoaded = false;
            }

        }

        public void ProoforPrint_GotFocus(object sender, RoutedEventArgs e)
        {
            // A progress window is created only when nothing is printing or processing and no
            // progress window is already open, so repeated focus events do not stack windows.
            if (isToBePrinted == false && isProcessing == false && progress == null)
            {
                progress = new radProgress("Loading Data...", string.Empty);
                progress.Owner = this;
                progress.WindowStartupLocation = WindowStartupLocation.CenterOwner;
                progress.Show();
                progress.Activate();

            }
            
            // The comparison is by reference on object. It matches when the caller passes the
            // string literal "sendResults" as sender, because the runtime interns literals to one
            // instance.
            if (sender == (object)"sendResults")
            {
                // Refresh runs on a pool thread and receives "sendResults" as its state, so it can
                // tell this path from the others. Every other sender gets null state.
                ThreadPool.QueueUserWorkItem(new WaitCallback(Refresh), "sendResults");
                return;
            }
            else
            {
                // pass the param as null
                ThreadPool.QueueUserWorkItem(new WaitCallback(Refresh), null);
                return;
            }         
            
        }
        /// <summary>
        /// This overload hands oldFocus to the progress window and always queues Refresh with null
        /// state, with no "sendResults" case.
        /// </summary>
        public void ProoforPrint_GotFocus(object sender, RoutedEventArgs e, System.Windows.Controls.Control oldFocus)
        {
            if (isToBePrinted == false && isProcessing == false && progress == null)
            {
                progress = new radProgress("Loading Data...", string.Empty, oldFocus);
                progress.Owner = this;
                progress.WindowStartupLocation = WindowStartupLocation.CenterOwner;
                progress.Show();
                progress.Activate();

            }

            ThreadPool.QueueUserWorkItem(new WaitCallback(Refresh), null);

        }
        private void checkItem(object sender, RoutedEventArgs e)
        {
            RadTreeViewItem item = (RadTreeViewItem)sender;
            // Expanding the item that raised the event shows its children, such as the inspection
            // nodes under a group.
            item.IsExpanded = true;
        }
        private void viewCert(object sender, RoutedEventArgs e)
        {
            this.ContentFrame.Content = null;
            RadTreeViewItem item = (RadTreeViewItem)sender;
            // The id is the run of digits at the end of the item name. For example, "insp1234"
            // matches "1234", giving 1234. A name with no trailing digits leaves m.Value empty,
            // and Convert.ToInt64 then throws a FormatException.
            string pattern = @"(\d+)$";
            Match m = Regex.Match(item.Name, pattern);
            long id = Convert.ToInt64(m.Value);
            // If no inspection has that id, ins is null and the frame is left empty after the
            // clear above.
            Inspection ins = App.myGlobals.inspectionList.Where(i => i.InspectionId == id).FirstOrDefault();
            if (ins != null)
            {
                // These five certificate type strings pick the weight certificate page. Any other
                // value, including a new type, falls through to the general Certificate page.
                if ((ins.CertificateTypeServiceType.SelectedCertificate == "Class X Weights (Official)") || (ins.CertificateTypeServiceType.SelectedCertificate == "Class Y Weights (Official)") || (ins.CertificateTypeServiceType.SelectedCertificate == "Stowage Exam (Official)") || (ins.CertificateTypeServiceType.SelectedCertificate == "Classified Weights 1 and 2 (Unofficial)") || (ins.CertificateTypeServiceType.SelectedCertificate == "Commodity Weights (AMA Official)"))
                {
                    this.ContentFrame.Navigate(new WeightCertificate(ins, "view", this));
                }
                else
                {
                    // The page is stored in ProofedCertificate so other code in the class can
                    // reach the one currently shown; weight pages are not stored.
                    ProofedCertificate = new Certificate(ins, "view", this);
                    this.ContentFrame.Navigate(ProofedCertificate);
                }
            }
        }
        //This function checks to see if there are pages to remove in the journal, and if there are, removes those pages.
        //This keeps the navigation journal from growing and slowing the program down.
        public void ClearHistory()
        {
            // When the frame has neither back nor forward history, there is nothing to remove.
            if ((!this.ContentFrame.CanGoBack) && (!this.ContentFrame.CanGoForward))
            {
                return;
            }
            // RemoveBackEntry returns null once the back stack is empty, so the loop drains every
            // back entry. Forward entries are left in place.
            JournalEntry entry = this.ContentFrame.RemoveBackEntry();
            while (entry != null)
            {
                entry = this.ContentFrame.RemoveBackEntry();
            }
        }
        /// <summary>
        /// Unlike the sender-based overload, this one clears the navigation journal before
        /// navigating. It looks the inspection up again by id, so the page shows the instance held
        /// in the global list.
        /// </summary>
        private void viewCert(Inspection ins)
        {
            //Clear our existing certificate
            this.ContentFrame.Content = null;

            long id = Convert.ToInt64(ins.InspectionId);

            //Clear the journal history stored in our app.  This ensures that we don't take a memory hit.
            ClearHistory();

            //Get our inspection
            Inspection inspection = App.myGlobals.inspectionList.Where(i => i.InspectionId == id).FirstOrDefault();
            if (inspection != null)
            {

                if (inspection.CertificateTypeServiceType.SelectedCertificate == "Class X Weights (Official)" || inspection.CertificateTypeServiceType.SelectedCertificate == "Class Y Weights (Official)" || inspection.CertificateTypeServiceType.SelectedCertificate == "Stowage Exam (Official)" || inspection.CertificateTypeServiceType.SelectedCertificate == "Classified Weights 1 and 2 (Unofficial)" || inspection.CertificateTypeServiceType.SelectedCertificate == "Commodity Weights (AMA Official)")
                {
                    //We are not editing this certificate, were viewing it and printing it from here.
                    this.ContentFrame.Navigate(new WeightCertificate(inspection, "view", this));
                }
                else
                {
                    //We are viewing the Certificate here, but not editing it.
                    ProofedCertificate = new Certificate(inspection, "view", this);
                    this.ContentFrame.Navigate(ProofedCertificate);
                }
            }
        }
        private void viewCertPrint(object sender, RoutedEventArgs e)
        {
            RadTreeViewItem item = (RadTreeViewItem)sender;
            string pattern = @"(\d+)$";
            Match m = Regex.Match(item.Name, pattern);
            // The same trailing-digit parse as viewCert applies, with the same FormatException on
            // names without digits.
            long id = Convert.ToInt64(m.Value);
            Inspection ins = App.myGlobals.inspectionList.Where(i => i.InspectionId == id).FirstOrDefault();
            // ins is passed as is; when no inspection matches the id, PrintCertificates receives
            // null.
            this.ContentFrame.Navigate(new PrintCertificates(ins, this));


        }
        private void OnConfirmDelete(object sender, WindowClosedEventArgs e)
        {
            // DialogResult is a nullable bool, and only an explicit Yes (true) proceeds; No or
            // closing the dialog does nothing.
            if (e.DialogResult != null && e.DialogResult.Value)
            {
                this.Cursor = Cursors.Wait;
                RadOutlookBarItem item = radOutlookBar1.SelectedItem as RadOutlookBarItem;
                // With the proofing bar selected the deletion targets proofedRadTree; otherwise
                // currentTree keeps whatever tree it already referenced.
                if (item.Name == "proofingBar")
                {
                    currentTree = proofedRadTree;
                }

                foreach (var inspectionNode in currentTree.CheckedItems)
                {
                    // CheckedItems holds data items, so each one is mapped back to its visual
                    // container to read its name and path.
                    RadTreeViewItem node = currentTree.ContainerFromItemRecursive(inspectionNode);
                    // Only non-root nodes with no children count as inspection nodes; checked
                    // group or root nodes are skipped.
                    if (node != null && !node.IsRootItem && node.Items.Count == 0)
                    {
                        App.myGlobals.logger.LogStatus("MainWindow.xaml.cs: Process_Click: apply new values to inspection");

                        string owner = node.FullPath.ToString();
                        owner = owner.Substring(0, owner.IndexOf("\\"));

                        string pattern = @"(\d+)$";
                        Match m = Regex.Match(node.Name, pattern);
                        long id = Convert.ToInt64(m.Value);
                        Inspection ins = App.myGlobals.inspectionList.Where(i => i.InspectionId == id).FirstOrDefault();
                        if (ins != null)
                        {
                            if ((ins.CertificateTypeServiceType.SelectedCertificate == "Class X Weights (Official)") || (ins.CertificateTypeServiceType.SelectedCertificate == "Class Y Weights (Official)") || (ins.CertificateTypeServiceType.SelectedCertificate == "Stowage Exam (Official)") || (ins.CertificateTypeServiceType.SelectedCertificate == "Classified Weights 1 and 2 (Unofficial)") || (ins.CertificateTypeServiceType.SelectedCertificate == "Commodity Weights (AMA Official)"))
                            {
                                WeightCertificate ct = new WeightCertificate(ins, "view", this);
                                // Each inspection is deleted by building its page in view mode and
                                // calling BatchDelete, one inspection at a time in checked order.
                                ct.BatchDelete();
                            }
                            else
                            {
                                ProofedCertificate = new Certificate(ins, "view", this);
                                ProofedCertificate.BatchDelete();
                            }
                        }
                    }
                }
                // The wait cursor is restored only after the whole loop has finished.
                this.Cursor = Cursors.Arrow;
            }
        }
        private void DeleteBtn_Click(object sender, RoutedEventArgs e)
        {
            // RadWindow.Confirm does not block here; the deletion itself happens later in
            // OnConfirmDelete through the Closed callback.
            RadWindow.Confirm(new DialogParameters()
                                {
                                    Header = "Confirm Delete",
                                    Owner = App.myGlobals.BRIROTORMainWindow,
                                    DialogStartupLocation = WindowStartupLocation.CenterOwner,
                                    Closed = OnConfirmDelete,
                                    Content = "Are you sure you want to permanently delete these inspections?",
                                    IconContent = "",
                                    OkButtonContent = "Yes",
                                    CancelButtonContent = "No"
                                }
                            );
        }
    }
}
