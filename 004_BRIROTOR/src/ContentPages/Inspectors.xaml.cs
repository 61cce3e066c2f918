/*
 * Edits one inspector record in the main window's content frame. All changes go to the shared
 * App.myGlobals.currentInspector, which the constructor sets and binds. Save and delete send that
 * object through the WCF client with the active session id, update the shared inspectorList, and
 * navigate to the inspector list page. A signature image can come from an image file or from the
 * sigPlusNET pad, and both paths store it as BMP bytes in Signature and show it in the image
 * control. Pad controls appear only when the global flag enables them, and a SigPlus.ini file in
 * the Windows folder is taken as the sign that the pad software is installed.
 */
using System;
using System.ServiceModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using System.Windows.Media.Imaging;
using System.IO;
using POCO_Entities;
using Telerik.Windows.Controls;
using Microsoft.Win32;
using System.Collections.Generic;
using System.Linq;
using System.Xaml;
using System.Drawing;
using System.Drawing.Imaging;
using System.Diagnostics;

namespace BRIROTOR.ContentPages
{
    /// <summary>
    /// This page allows an administrator to add/remove/edit an inspector.
    /// </summary>
    public partial class Inspectors : Page
    {
        /// <summary>
        /// Shows the given inspector for editing.
        /// </summary>
        /// <param name="myInspector">Inspector from grid, could be new inspector</param>
        public Inspectors(Inspector myInspector)
        {
            InitializeComponent();

            // Stores the caller's object itself, not a copy, so edits made through the page change
            // that same instance wherever else it is referenced.
            App.myGlobals.currentInspector = myInspector;
            
            // Attaches the company from the current configuration so bound fields can show it;
            // save and delete clear it again before calling the service, and save restores it
            // afterwards.
            App.myGlobals.currentInspector.InspectionCompany = App.myGlobals.currentCompanyConfig.InspectionCompany;

            // Binding to the whole globals object lets the form reach the inspector through
            // currentInspector; Button_Clear removes this context to blank the form.
            this.inspectorGrid.DataContext = App.myGlobals;

            if (App.myGlobals.currentInspector.Signature != null)
            {
                try
                {
                    // Signature holds encoded image bytes, as written by ConvertImageToByteArray.
                    // A corrupt or unsupported array throws at EndInit, which is only logged, so
                    // the page still opens with an empty image.
                    var bitmapImage = new BitmapImage();
                    bitmapImage.BeginInit();
                    bitmapImage.StreamSource = new System.IO.MemoryStream(App.myGlobals.currentInspector.Signature);
                    bitmapImage.EndInit();
                    this.image.Source = bitmapImage;
                }
                catch (Exception exc)
                {
                    App.myGlobals.logger.LogDebug("Unable to decode bitmap logo", exc);
                }
            }

            //enable/disable install sig pad button
            try
            {
                // A missing SigPlus.ini in the Windows folder means the install button is offered;
                // a present one means the signing panel is shown instead.
                string sigIni = Environment.GetFolderPath(Environment.SpecialFolder.Windows) + @"\SigPlus.ini";

                if (!System.IO.File.Exists(sigIni))
                {
                    installSigPadBtn.Visibility = System.Windows.Visibility.Visible;
                }
                else
                {
                    installSigPadBtn.Visibility = System.Windows.Visibility.Collapsed;
                    signatureStackPanel.Visibility = System.Windows.Visibility.Visible;
                }
                
            }
            catch(Exception ex)
            {
                RadWindow.Alert(new DialogParameters
                {
                    Content = "Unable to see file",
                    Owner = App.myGlobals.BRIROTORMainWindow,
                    DialogStartupLocation = WindowStartupLocation.CenterOwner
                });
                App.myGlobals.logger.LogError("Unable to locate file. See Error.",ex);
            }

            //Handle signature pad enable/disable
            if (App.myGlobals.isSignaturePadEnabled)
            {
                // This block runs after the ini check and overrides it. When the pad is enabled,
                // the install button becomes visible even if SigPlus.ini was found. When it is
                // disabled, every signature control is collapsed whatever the check decided.
                this.installSigPadBtn.Visibility = System.Windows.Visibility.Visible;
                this.uploadImageBtn.Visibility = System.Windows.Visibility.Visible;
                imgLbl.Visibility = System.Windows.Visibility.Visible;
            }
            else
            {
                this.uploadImageBtn.Visibility = System.Windows.Visibility.Collapsed;
                imgLbl.Visibility = System.Windows.Visibility.Collapsed;
                this.installSigPadBtn.Visibility = System.Windows.Visibility.Collapsed;
                signatureStackPanel.Visibility = System.Windows.Visibility.Collapsed;
                SignatureLbl.Visibility = System.Windows.Visibility.Collapsed;
            }
        }

        #region Buttons
        /// <summary>
        /// Check if bound values are valid and update the changes to the database.
        /// If the inspector is newly created, save in the InspectorList page one.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void Button_Save(object sender, RoutedEventArgs e)
        {
            // BasicHttpBinding is the property class to work on highest size important to pass any file
            if (App.WCFClient.Endpoint.Binding is BasicHttpBinding) // check binding
            {
                // Raises the binding's message, buffer and array limits to 5,000,000 bytes each
                // before the call, so an inspector carrying a large signature array is not refused
                // by smaller limits.
                BasicHttpBinding _basicBinding = (BasicHttpBinding)App.WCFClient.Endpoint.Binding;
                int maxSize = 5000000;//  5MB  you can  change according to your file.
                _basicBinding.MaxReceivedMessageSize = maxSize;  //5000000   5000  KB
                _basicBinding.MaxBufferSize = maxSize;
                _basicBinding.ReaderQuotas.MaxArrayLength = maxSize;
            }

            // Same clearing as in OnConfirmDelete, so only the inspector's own fields go to the
            // service; the company is reattached below after a successful save.
            App.myGlobals.currentInspector.InspectionCompany = null;
            App.myGlobals.currentInspector.Inspections = null;

            try
            {
                // The service returns the inspector id, and writing it back gives a newly created
                // inspector the id the service assigned.
                App.myGlobals.currentInspector.InspectorId = App.WCFClient.saveInspector(App.myGlobals.currentInspector, App.myGlobals.session.ActiveSessionId);
            }
            catch
            {
                // Any exception from the call is reported as a lost connection, and the method
                // returns before the list is updated or the page is left.
                RadWindow.Alert(new DialogParameters
                {
                    Content = "Internet connection lost - Could not save Inspector.",
                    Owner = App.myGlobals.BRIROTORMainWindow,
                    DialogStartupLocation = WindowStartupLocation.CenterOwner
                });
                return;
            }
            // A new inspector is added to the list once; one already in it is left alone, so
            // repeated saves add no duplicates.
            if (!App.myGlobals.inspectorList.Contains(App.myGlobals.currentInspector))
            {
                App.myGlobals.inspectorList.Add(App.myGlobals.currentInspector);
            }
            App.myGlobals.currentInspector.InspectionCompany = App.myGlobals.currentCompanyConfig.InspectionCompany;
            App.myGlobals.BRIROTORMainWindow.ContentFrame.Source = new Uri("/ContentPages/InspectorList.xaml", UriKind.Relative);
        }

        /// <summary>
        /// Clear the currentBinding in the grid
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void Button_Clear(object sender, RoutedEventArgs e)
        {
            // Only detaches the form from the data, so the fields show blank; currentInspector
            // keeps its values and nothing is saved.
            this.inspectorGrid.DataContext = null;
        }

        /// <summary>
        /// Navigate back to the Home page
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void Button_Close(object sender, RoutedEventArgs e)
        {
            // Navigates home without calling the service.
            App.myGlobals.BRIROTORMainWindow.ContentFrame.Source = new Uri("/ContentPages/Home.xaml", UriKind.Relative);
        }


        #endregion

        #region Button Events
        /// <summary>
        /// Delete the current Inspector from the database and remove from memory.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void Button_Delete(object sender, RoutedEventArgs e)
        {
            // The delete itself happens in OnConfirmDelete, which is attached as the Closed
            // callback and runs once the dialog closes.
            RadWindow.Confirm(new DialogParameters()
                {
                    Header = "Confirm Delete",
                    Owner = App.myGlobals.BRIROTORMainWindow,
                    DialogStartupLocation = WindowStartupLocation.CenterOwner,
                    Closed = OnConfirmDelete,
                    Content = "Are you sure you want to permanently delete this Inspector?",
                    IconContent = "",
                    OkButtonContent = "Yes",
                    CancelButtonContent = "No"
                });
        }
        private void OnConfirmDelete(object sender, WindowClosedEventArgs e)
        {
            // A null result or a false one from No leaves the inspector untouched; only Yes
            // continues.
            if (e.DialogResult != null)
                if (e.DialogResult.Value)
                {
                    /* NOTE -- Possible infinite recursion loop... must null these values when trying 
                     * to save or create relations involving an InspectionCompany
                    */
                    App.myGlobals.currentInspector.InspectionCompany = null;
                    App.myGlobals.currentInspector.Inspections = null;

                    try
                    {
                        // The list entry and the current reference are removed only after the
                        // service call returns; if it throws, both stay as they were.
                        App.WCFClient.deleteInspector(App.myGlobals.currentInspector, App.myGlobals.session.ActiveSessionId);
                        App.myGlobals.inspectorList.Remove(App.myGlobals.currentInspector);
                        App.myGlobals.currentInspector = null;
                    }
                    catch
                    {
                        RadWindow.Alert(new DialogParameters
                        {
                            Content = "Network connection was lost -- Inspector not deleted.",
                            Owner = App.myGlobals.BRIROTORMainWindow,
                            DialogStartupLocation = WindowStartupLocation.CenterOwner
                        });
                    }

                    // Runs whether or not the delete succeeded, so after a failure the user is
                    // returned to the list with the inspector still in it.
                    App.myGlobals.BRIROTORMainWindow.ContentFrame.Source = new Uri("/ContentPages/InspectorList.xaml", UriKind.Relative);
                }
        }

        private void browseButton_Click(object sender, RoutedEventArgs e)
        {
            OpenFileDialog opnDlg = new OpenFileDialog();

            // Prefills the name and default extension. No Filter is set, so any file can be
            // picked, and a file that is not an image is caught when decoding fails below.
            opnDlg.FileName = "Logo";
            opnDlg.DefaultExt = ".jpg";

            if (opnDlg.ShowDialog() == true)
            {
                var fi = new System.IO.FileInfo(opnDlg.FileName);
                // The limit applies to the file on disk and the test is strictly greater: a
                // 120,000-byte file is rejected, while exactly 100,000 bytes passes.
                if (fi.Length > 100000)
                {
                    DialogParameters p = new DialogParameters();
                    string message = "ERROR: Cannot select a logo file that is larger than 100,000 bytes (100KB). Please use an image manipulation software to make the logo smaller.";
                    p.Content = new TextBlock() { Text = message, TextWrapping = TextWrapping.Wrap, Width = 250 };
                    p.Owner = App.myGlobals.BRIROTORMainWindow;
                    p.DialogStartupLocation = WindowStartupLocation.CenterOwner;
                    RadWindow.Alert(p);
                    return;
                }
                var imagePath = opnDlg.FileName;
                try {
                    // The decoded image, not the original file bytes, is what gets stored, through
                    // the BMP re-encoding below; the as-cast always succeeds because the object
                    // was created as a BitmapImage.
                    ImageSource imgs = new BitmapImage(new Uri(imagePath));
                    var bitmapImage = imgs as BitmapImage;
                    // Signature changes only in memory here; it reaches the database when
                    // Button_Save sends the inspector.
                    App.myGlobals.currentInspector.Signature = ConvertImageToByteArray(bitmapImage);
                    image.Source = imgs;
                }
                catch(Exception) 
                { 
                    RadWindow.Alert(new DialogParameters
                    {
                        Content = "Error opening logo file: " + imagePath,
                        Owner = App.myGlobals.BRIROTORMainWindow,
                        DialogStartupLocation = WindowStartupLocation.CenterOwner
                    });
                }
            }
        }
        public byte[] ConvertImageToByteArray(BitmapImage src)
        {
            // Encodes the first frame as uncompressed BMP whatever the source format, so a JPEG
            // that passed the 100,000-byte file check can produce a much larger array.
            MemoryStream stream = new MemoryStream();
            BitmapEncoder encoder = new BmpBitmapEncoder();
            encoder.Frames.Add(BitmapFrame.Create(src));
            encoder.Save(stream);
            stream.Flush();
            // ToArray copies the whole buffer whatever the stream position, so no rewind is needed
            // after Save.
            return stream.ToArray();
        }
        #endregion
        #region Sig Pad
        //successfully closed app, so install
        private void OnConfirmClosedSignaturePad(object sender, WindowClosedEventArgs e)
        {
            // Only a Yes answer starts the installer from the SignaturePad folder under the
            // application directory; Process.Start hands the .msi to the shell, which opens it
            // with its associated program.
            if (e.DialogResult != null && e.DialogResult.Value)
            {
                string setupDir = System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, @"SignaturePad\");

                System.Diagnostics.Process.Start(setupDir + "SignaturePlus_Setup.msi");                    
            }
            else
            {
                RadWindow temp = new RadWindow();
                temp.Close();
            }
        }

        #endregion
        //invoke sig pad dialog box
        private void signRadBtn_Click(object sender, RoutedEventArgs e)
        {
            // Pairs with the state 0 that saveRadBtn_Click and clearRadBtn_Click set.
            sigPlusNET.SetTabletState(1);
        }

        private void clearRadBtn_Click(object sender, RoutedEventArgs e)
        {
            // Sets the compression and justify values back to 0 after saveRadBtn_Click set them to
            // 1 and 5, and sets the tablet state to 0 as saving does.
            sigPlusNET.ClearTablet();
            sigPlusNET.SetSigCompressionMode(0);
            sigPlusNET.SetJustifyMode(0);
            sigPlusNET.SetTabletState(0);
        }

        private void saveRadBtn_Click(object sender, RoutedEventArgs e)
        {
            // No captured points means nothing was signed, so the else branch asks the user to
            // sign instead of saving an empty image.
            if (sigPlusNET.NumberOfTabletPoints() > 0)
            {
                sigPlusNET.SetTabletState(0);
                // The exported image is 250 by 75 pixels; the other numeric settings are passed to
                // the pad library as given.
                sigPlusNET.SetImageXSize(250);
                sigPlusNET.SetImageYSize(75);
                sigPlusNET.SetAntiAliasLineScale(1.0f); // to anti alias the image, if required       
                sigPlusNET.SetTabletResolution(410);
                sigPlusNET.SetJustifyMode(5);
                sigPlusNET.SetImagePenWidth(1); // increasing the pen thickness
                sigPlusNET.SetSigCompressionMode(1);
                sigPlusNET.SetImageFileFormat(3);
                System.Drawing.Image sigImage = sigPlusNET.GetSigImage();

                // The signature passes through two fixed files in SignaturePad\Temp under the
                // application directory: new.jpg holds the pad output and new1.jpg the recolored
                // copy. Each save overwrites both.
                string tempDir = System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, @"SignaturePad\Temp\");
                string tempFile = "new.jpg";

                if (!System.IO.Directory.Exists(tempDir))
                {
                    System.IO.Directory.CreateDirectory(tempDir);
                }

                string tempFullPath = System.IO.Path.Combine(tempDir, tempFile);

                sigImage.Save(tempFullPath, ImageFormat.Jpeg);
                
                // GDI+ multiplies each pixel's (R, G, B, A, 1) vector by this matrix and clamps
                // the results to 0..1. Red, green and alpha stay unchanged, and the new blue is
                // green plus blue plus 0.5. A black stroke pixel (0,0,0) becomes (0,0,0.5), a dark
                // blue, while a white background pixel (1,1,1) clamps blue to 1 and stays white.
                float[][] matrixItems ={ 
                   new float[] {1, 0, 0, 0, 0},
                   new float[] {0, 1, 1, 0, 0},
                   new float[] {0, 0, 1, 0, 0},
                   new float[] {0, 0, 0, 1, 0},
                   new float[] {0, 0, 0.5f, 0, 1}};


                ColorMatrix colorMatrix = new System.Drawing.Imaging.ColorMatrix(matrixItems);

                // The JPEG is reloaded from disk and drawn through the matrix into a fresh bitmap
                // of the same size; the source image is disposed before new1.jpg is written.
                System.Drawing.Image img = System.Drawing.Image.FromFile(tempFullPath);
                System.Drawing.Imaging.ImageAttributes attributes = new System.Drawing.Imaging.ImageAttributes();
                attributes.SetColorMatrix(colorMatrix);

                Bitmap bmp = new Bitmap(img.Width, img.Height);

                Graphics graphics = Graphics.FromImage(bmp);
                Rectangle rect = new Rectangle(0, 0, img.Width, img.Height);
                graphics.DrawImage(img, rect, 0, 0, img.Width, img.Height, System.Drawing.GraphicsUnit.Pixel, attributes);
                graphics.Dispose();
                img.Dispose();
                string tempFile1 = "new1.jpg";
                string tempChangeColor = System.IO.Path.Combine(tempDir, tempFile1);
                if (System.IO.File.Exists(tempFullPath))
                {
                    bmp.Save(tempChangeColor, ImageFormat.Jpeg);
                    bmp.Dispose();
                }

                // Same path as tempChangeColor, rebuilt from the base directory.
                string signatureFile = System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, @"SignaturePad\Temp\new1.jpg");

                var fi = new System.IO.FileInfo(signatureFile);
                // Measures the recolored JPEG; the array stored afterwards is the BMP re-encoding,
                // which this check does not limit.
                if (fi.Length > 100000)
                {
                    DialogParameters p = new DialogParameters();
                    string message = "ERROR: Cannot select a logo file that is larger than 100,000 bytes (100KB). Please use an image manipulation software to make the logo smaller.";
                    p.Content = new TextBlock() { Text = message, TextWrapping = TextWrapping.Wrap, Width = 250 };
                    p.Owner = App.myGlobals.BRIROTORMainWindow;
                    p.DialogStartupLocation = WindowStartupLocation.CenterOwner;
                    RadWindow.Alert(p);
                    return;
                }
                var imagePath = signatureFile;
                try
                {
                    Uri u = new Uri(imagePath);
                    var bitmapImage = new BitmapImage();
                    bitmapImage.BeginInit();
                    // OnLoad reads the whole file at EndInit, and IgnoreImageCache stops WPF from
                    // reusing an image cached earlier for this same URI, so each new signature
                    // written to new1.jpg is actually read again.
                    bitmapImage.CacheOption = BitmapCacheOption.OnLoad;
                    bitmapImage.CreateOptions = BitmapCreateOptions.IgnoreImageCache;
                    bitmapImage.UriSource = u;
                    bitmapImage.EndInit();
                    App.myGlobals.currentInspector.Signature = ConvertImageToByteArray(bitmapImage);

                    if (App.myGlobals.currentInspector.Signature != null)
                    {
                        try
                        {
                            // The stored bytes are decoded again for display, so the image control
                            // shows exactly what will be saved, in the same way the constructor
                            // shows a stored signature.
                            var bitmapImage2 = new BitmapImage();
                            bitmapImage2.BeginInit();
                            bitmapImage2.StreamSource = new System.IO.MemoryStream(App.myGlobals.currentInspector.Signature);
                            bitmapImage2.EndInit();
                            this.image.Source = bitmapImage2;
                        }
                        catch (Exception exc)
                        {
                            App.myGlobals.logger.LogDebug("Unable to decode bitmap logo", exc);
                        }
                    }
                }
                catch (Exception)
                {
                    RadWindow.Alert(new DialogParameters
                    {
                        Content = "Error opening logo file: " + imagePath,
                        Owner = App.myGlobals.BRIROTORMainWindow,
                        DialogStartupLocation = WindowStartupLocation.CenterOwner
                    });
                }
            }
            else
            {
                MessageBox.Show("Please sign before saving.");
            }

        }

        /// <summary>
        /// run setup to install sigpad
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void installSigPadBtn_Click(object sender, RoutedEventArgs e)
        {
            string setupDir = System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, @"SignaturePad\");
            
            string sigIni = Environment.GetFolderPath(Environment.SpecialFolder.Windows) + @"\SigPlus.ini";

            try
            {
                App.myGlobals.logger.LogInfo("Inspectors.xaml.cs - sig pad setup location: " + setupDir + "SignaturePlus_Setup.msi");
                // WaitForExit blocks the UI thread until the installer ends, so HasExited is
                // already true at the next check.
                System.Diagnostics.Process proc = System.Diagnostics.Process.Start(setupDir + "SignaturePlus_Setup.msi");
                proc.WaitForExit();
                if (proc.HasExited)
                {
                    // Success is judged by the ini file, not the exit code. On success the page is
                    // rebuilt as a new Inspectors instance for the same inspector, so the
                    // constructor applies its visibility rules again.
                    if (System.IO.File.Exists(sigIni))
                    {
                        installSigPadBtn.Visibility = System.Windows.Visibility.Collapsed;
                        signatureStackPanel.Visibility = System.Windows.Visibility.Visible;
                        App.myGlobals.BRIROTORMainWindow.ContentFrame.Navigate(new Inspectors(App.myGlobals.currentInspector));
                    }
                    else
                    {
                        RadWindow.Alert(new DialogParameters
                        {
                            Content = "File could not be found. Please try to repair or reinstall the program.",
                            Owner = App.myGlobals.BRIROTORMainWindow,
                            DialogStartupLocation = WindowStartupLocation.CenterOwner
                        });
                    }
                }
            }
            catch (Exception ex)
            {
                // This path also covers a missing installer file, since Process.Start throws when
                // it cannot open the .msi.
                App.myGlobals.logger.LogError("Inspectors.xaml.cs - error running SignaturePlus_Setup.msi \r\n" + ex.ToString());
                RadWindow.Alert(new DialogParameters
                {
                    Content = "Could not install file. Please try again.",
                    Owner = App.myGlobals.BRIROTORMainWindow,
                    DialogStartupLocation = WindowStartupLocation.CenterOwner
                });
            }
        }

        private void BackBtn_Click(object sender, RoutedEventArgs e)
        {
            // Returns to the list without calling the service.
            App.myGlobals.BRIROTORMainWindow.ContentFrame.Source = new Uri("/ContentPages/InspectorList.xaml", UriKind.Relative);
        }

        private void RemoveSigBtn_Click(object sender, RoutedEventArgs e)
        {
            // Removes the signature from memory and from view only; the database keeps the old one
            // until Button_Save sends the inspector.
            App.myGlobals.currentInspector.Signature = null;
            this.image.Source = null;
        }
    }
}
