/*
 * Prepares a fresh download folder when the page loads and downloads PayrollApp.exe into it from
 * the configured update URL. The download runs asynchronously: progress events fill the progress
 * bar, and the completion handler clears MySQL connection pools, starts the downloaded program and
 * ends the process. Cancellation, download errors and exceptions in any step all navigate to a
 * MessageUpdatePage that shows the message with an Ok button. Page_Loaded must set the path field
 * before StartDownload runs, because every later step builds its file path by appending to it.
 */
using System;

using System.ComponentModel;
using System.Data;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Shapes;

namespace PayrollApp.UpdateApp
{
    /// <summary>
    /// Interaction logic for DownloadPage.xaml
    /// </summary>
    public partial class DownloadPage : Page
    {
        /// <summary>
        /// Holds the download folder and ends with a directory separator, so file names are joined
        /// by plain concatenation. It stays empty until Page_Loaded sets it.
        /// </summary>
        string path = string.Empty;

        public DownloadPage()
        {
            InitializeComponent();
        }

        private void Page_Loaded(object sender, RoutedEventArgs e)
        {
            try
            {
                string baseTemp;
                // Use the user's environment temp path first
                if (System.IO.Directory.Exists(System.IO.Path.GetTempPath()))
                {
                    baseTemp = System.IO.Path.GetTempPath();
                }
                else
                {
                    // Last resort: use system drive temp
                    var systemDrive = System.IO.Path.GetPathRoot(
                        Environment.GetFolderPath(Environment.SpecialFolder.System)
                    );
                    // GetPathRoot yields a drive root such as "C:\", so this becomes "C:\Temp\",
                    // which is created below if it is missing.
                    var tempPath = systemDrive + @"Temp\";

                    if (!System.IO.Directory.Exists(tempPath))
                    {
                        System.IO.Directory.CreateDirectory(tempPath);
                    }
                    baseTemp = tempPath;
                }

                // Download into a new folder of its own under the temp path
                path = System.IO.Path.Combine(baseTemp, System.IO.Path.GetRandomFileName())
                       + System.IO.Path.DirectorySeparatorChar;
                System.IO.Directory.CreateDirectory(path);

                // Runs only after the folder exists. If creating it throws, the catch below shows
                // the error and no download starts.
                StartDownload();
            }
            catch (Exception ex)
            {
                NavigationService?.Navigate(new MessageUpdatePage(ex.Message, "Ok"));
            }
        }

        private void StartDownload()
        {
            try
            {
                // Delete existing file if it exists
                if (System.IO.File.Exists(path + "PayrollApp.exe"))
                {
                    System.IO.File.Delete(path + "PayrollApp.exe");
                }

                // UpdateUrl is joined by concatenation, so it must end with a separator such as
                // "/" for the file name to form a valid address.
                string updateUrl = Properties.Settings.Default.UpdateUrl + "PayrollApp.exe";

                var client = new WebClient();
                client.DownloadProgressChanged += client_DownloadProgressChanged;
                client.DownloadFileCompleted += client_DownloadFileCompleted;

                // Returns at once. The handlers attached above receive progress and the final
                // result later, and WebClient raises these events through the synchronization
                // context of the calling UI thread.
                client.DownloadFileAsync(
                    new Uri(updateUrl),
                    path + "PayrollApp.exe"
                );
            }
            catch (Exception ex)
            {
                NavigationService?.Navigate(new MessageUpdatePage(ex.Message, "Ok"));
            }
        }

        private void client_DownloadProgressChanged(object sender, DownloadProgressChangedEventArgs e)
        {
            try
            {
                double bytesIn = e.BytesReceived;
                double totalBytes = e.TotalBytesToReceive;
                // With no length sent (-1 or 0) the bar stays at 0 until the download completes.
                double percentage = totalBytes > 0 ? bytesIn / totalBytes * 100 : 0;

                // For example, 512 of 2048 bytes gives 25. Truncating drops fractions, so 99.9
                // shows as 99 until the transfer finishes.
                progressBar.Value = Math.Truncate(percentage);
            }
            catch (Exception ex)
            {
                NavigationService?.Navigate(new MessageUpdatePage(ex.Message, "Ok"));
            }
        }

        private void client_DownloadFileCompleted(object sender, System.ComponentModel.AsyncCompletedEventArgs e)
        {
            try
            {
                // Cancellation and errors each show a message and return before the downloaded
                // file is run, because the file may be incomplete.
                if (e.Cancelled)
                {
                    NavigationService?.Navigate(new MessageUpdatePage("The download was cancelled.", "Ok"));
                    return;
                }
                if (e.Error != null)
                {
                    NavigationService?.Navigate(new MessageUpdatePage(e.Error.Message, "Ok"));
                    return;
                }

                // Pools are cleared before the new program starts and this process exits.
                CloseConnection();

                // Start the downloaded installer
                System.Diagnostics.Process.Start(path + "PayrollApp.exe");

                // Close the updater application
                Environment.Exit(1);
            }
            catch (Exception ex)
            {
                NavigationService?.Navigate(new MessageUpdatePage(ex.Message, "Ok"));
            }
        }

        /// <summary>
        /// Any exception from clearing the pools is swallowed, so the downloaded program still
        /// starts.
        /// </summary>
        private void CloseConnection()
        {
            try
            {
                // Connections are opened per query and pooled when disposed, so the pool holds
                // the ones still open to the server.
                MySql.Data.MySqlClient.MySqlConnection.ClearAllPools();
            }
            catch (Exception)
            {
                // Silent fail - connection might already be closed
            }
        }
    }
}
