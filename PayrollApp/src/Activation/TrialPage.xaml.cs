/*
 * Shows a trial notice containing the order count passed in, and offers activation, an external
 * purchase link, or closing the hosting window; the count is stored at construction and written
 * into the text on load.
 */
using System;
using System.Diagnostics;
using System.Windows;
using System.Windows.Controls;

namespace PayrollApp.Activation
{
    /// <summary>
    /// Interaction logic for TrialPage.xaml
    /// </summary>
    public partial class TrialPage : Page
    {
        int orders = 0;
        public TrialPage(int orders)
        {
            InitializeComponent();
            this.orders = orders;
        }

        private void Page_Loaded(object sender, RoutedEventArgs e)
        {
            // Each "X" in the XAML text is swapped for the count, so with orders = 12 it reads
            // "12".
            txtMessage.Text = txtMessage.Text.Replace("X", orders.ToString());
        }
        private void btnActivate_Click(object sender, RoutedEventArgs e)
        {
            this.NavigationService.Navigate(new ActivatePage());
        }

        private void btnUpgrade_Click(object sender, RoutedEventArgs e)
        {
            string link = "https://store.example/checkout/buy/00000000-0000-0000-0000-000000000000";

            // UseShellExecute lets the operating system open the link in the default browser.
            var psi = new ProcessStartInfo
            {
                FileName = link,
                UseShellExecute = true
            };
            Process.Start(psi);
        }

        private void Cancel_Click(object sender, RoutedEventArgs e)
        {
            Window window = Window.GetWindow(this);
            if (window != null) { window.Close(); }
        }

    }
}
