/*
 * Shows the running assembly's version and, when asked, reads an XML file at the configured update
 * URL to find the latest version. The reader accepts only a root element named
 * PayrollApp_Business. It then walks every node below that root and keeps the text of the last
 * element named version. The parsed version is compared with the running one, and the result opens
 * a MessageUpdatePage. A newer version gives a Yes/No prompt, anything else gives an Ok message,
 * and read or parse errors show the exception text.
 */
using System;

using System.Linq;
using System.Reflection;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Xml;
using HandyControl.Controls;
using MessageBox = HandyControl.Controls.MessageBox;
using Window = System.Windows.Window;

namespace PayrollApp.UpdateApp
{
    /// <summary>
    /// Interaction logic for MainUpdatePage.xaml
    /// </summary>
    public partial class MainUpdatePage : Page
    {
        public MainUpdatePage()
        {
            InitializeComponent();
        }

      

        private void Page_Loaded(object sender, RoutedEventArgs e)
        {
            try
            {
                Version? currentVersion = Assembly.GetExecutingAssembly().GetName().Version;
                // GetName().Version can be null, which leaves only "Version: " displayed.
                txtVersion.Text = "Version: " + currentVersion?.ToString();
            }
            catch (Exception)
            {
                txtVersion.Text = "Not installed";
            }
        }

        private void btnChkUpdate_Click(object sender, RoutedEventArgs e)
        {
            checkUpdate();
        }

        /// <summary>
        /// Checks for updates by reading the latest version from the update server XML file
        /// </summary>
        private void checkUpdate()
        {
            Version? latestVersion = null;
            Mouse.OverrideCursor = Cursors.Wait;

            string xmlUrl = Properties.Settings.Default.UpdateUrl + "PayrollApp.xml";
            string xmlElementVersion = "PayrollApp_Business";

            // Declared outside the try so that both the catch and the finally can close it.
            XmlTextReader? xmlReader = null;
            try
            {
                xmlReader = new XmlTextReader(xmlUrl);
                xmlReader.DtdProcessing = DtdProcessing.Ignore;
                xmlReader.MoveToContent();

                string elementName = "";
                if ((xmlReader.NodeType == XmlNodeType.Element) && (xmlReader.Name == xmlElementVersion))
                {
                    while (xmlReader.Read())
                    {
                        if (xmlReader.NodeType == XmlNodeType.Element)
                        {
                            elementName = xmlReader.Name;
                        }
                        else
                        {
                            if ((xmlReader.NodeType == XmlNodeType.Text) && (xmlReader.HasValue))
                            {
                                // Text that is not a valid version makes the constructor throw,
                                // and the catch below turns that into an error page.
                                if (elementName == "version")
                                    latestVersion = new Version(xmlReader.Value);
                            }
                        }
                    }
                }
                else
                {
                    MessageBox.Show("Error not found Payroll App", "Update", MessageBoxButton.OK, MessageBoxImage.Error);
                }

                Mouse.OverrideCursor = null;
            }
            catch (Exception ex)
            {
                NavigationService?.Navigate(new MessageUpdatePage(ex.Message, "Ok"));
                if (xmlReader != null)
                {
                    xmlReader.Close();
                    Mouse.OverrideCursor = null;
                }
                // The finally block still runs after this return.
                return;
            }
            finally
            {
                if (xmlReader != null)
                {
                    xmlReader.Close();
                    Mouse.OverrideCursor = null;
                }
            }

            Version? currentVersion = Assembly.GetExecutingAssembly().GetName().Version;
            int result = currentVersion?.CompareTo(latestVersion) ?? 0;
            if (result < 0)
            {
                string message = "Version " + latestVersion.Major + "." + latestVersion.Minor + "." + latestVersion.Build + "." + latestVersion.Revision + " of PayrollApp is now available.\n" +
                                 "Would you like to download the new version?";
                // "YesNo" makes the message page add buttons, and Yes leads on to DownloadPage.
                NavigationService?.Navigate(new MessageUpdatePage(message, "YesNo"));
            }
            else
            {
                NavigationService?.Navigate(new MessageUpdatePage("No updates are available.", "Ok"));
            }
        }

        private void Close_Click(object sender, RoutedEventArgs e)
        {
            // Find and close the parent window
            Window? parentWindow = Window.GetWindow(this);
            // Closing the host window ends the updater dialog.
            parentWindow?.Close();
        }
    }
}
