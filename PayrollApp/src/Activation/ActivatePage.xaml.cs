using PayrollApp.Properties;
using System;
using System.Net.Http;
using System.Text;
using System.Windows;
using System.Windows.Controls;

namespace PayrollApp.Activation
{
    /// <summary>
    /// Interaction logic for ActivatePage.xaml. The key is posted as plain text to the licence
    /// server (Settings.LicenseServerUrl). Only a 200 answer whose text is ACTIVATED activates the
    /// program; any other answer is a refusal, and its text is shown on MessagePage.
    /// </summary>
    public partial class ActivatePage : Page
    {
        private static readonly HttpClient Http = new HttpClient { Timeout = TimeSpan.FromSeconds(20) };

        public ActivatePage()
        {
            InitializeComponent();
        }

        private async void btnActivate_Click(object sender, RoutedEventArgs e)
        {
            btnActivate.IsEnabled = false;
            string message;
            try
            {
                using var content  = new StringContent(txtKey.Text.Trim(), Encoding.UTF8, "text/plain");
                using var response = await Http.PostAsync(Settings.Default.LicenseServerUrl, content);
                string answer      = (await response.Content.ReadAsStringAsync()).Trim();

                if (response.IsSuccessStatusCode && answer == "ACTIVATED")
                {
                    CheckLicense.isActivated = true;
                    message = "The program is activated. Thank you.";
                }
                else
                {
                    message = $"The licence server did not accept the key ({(int)response.StatusCode}).\n{answer}";
                }
            }
            catch (Exception ex)
            {
                message = "The licence server could not be reached:\n" + ex.Message;
            }
            NavigationService.Navigate(new MessagePage(message));
        }
    }
}
