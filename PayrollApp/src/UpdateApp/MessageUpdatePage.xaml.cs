/*
 * Shows a message passed in by the caller. When the button mode is "YesNo", it replaces the
 * contents of stackButtons with No and Yes buttons. Yes moves forward to DownloadPage. No walks
 * back through the navigation journal to the first page and closes the window if that fails.
 */
using System;

using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

namespace PayrollApp.UpdateApp
{
    /// <summary>
    /// Interaction logic for MessageUpdatePage.xaml
    /// </summary>
    public partial class MessageUpdatePage : Page
    {
        /// <summary>
        /// The message and button mode are only stored here. Page_Loaded applies them after the
        /// page's controls have loaded.
        /// </summary>
        string message = string.Empty;
        string buttons = string.Empty;

        public MessageUpdatePage(string message, string buttons)
        {
            InitializeComponent();
            this.message = message;
            this.buttons = buttons;
        }

        private void Page_Loaded(object sender, RoutedEventArgs e)
        {
            if (message == string.Empty)
            {
                // An empty message is shown as the up-to-date text.
                message = "PayrollApp is up-to-date.";
            }
            txtMessage.Text = message;

            // This is an exact, case-sensitive match. "Ok" or any other value keeps the existing
            // buttons.
            if (buttons == "YesNo")
            {
                CreateYesNoButton();
            }
        }

        /// <summary>
        /// Creates Yes/No buttons for download confirmation
        /// </summary>
        private void CreateYesNoButton()
        {
            // Cleared first so that only No, the spacer and Yes remain, in that order.
            stackButtons.Children.Clear();

            // "Yes" button - Navigate to download page
            Button btnYes = new Button()
            {
                Content = "Yes",
                Width = 120,
                Height = 40,
                FontSize = 14
            };
            btnYes.Click += ButtonYes_Click;

            // Spacer
            Separator separator = new Separator()
            {
                Width = 10,
                Background = System.Windows.Media.Brushes.Transparent
            };

            // "No" button - Go back to main page
            Button btnNo = new Button()
            {
                Content = "No",
                Width = 120,
                Height = 40,
                FontSize = 14
            };
            btnNo.Click += Button_Click;

            stackButtons.Children.Add(btnNo);
            stackButtons.Children.Add(separator);
            stackButtons.Children.Add(btnYes);
        }

        private void ButtonYes_Click(object sender, RoutedEventArgs e)
        {
            // Navigate to download page to start the update
            NavigationService?.Navigate(new DownloadPage());
        }

        private void Button_Click(object sender, RoutedEventArgs e)
        {
            // Go back to main update page
            try
            {
                // Steps back until the journal is empty. For example, Main → Message returns to
                // MainUpdatePage. A null NavigationService throws, and the catch then closes the
                // window instead.
                while (NavigationService.CanGoBack)
                {
                    NavigationService.GoBack();
                }
            }
            catch (Exception)
            {
                // If navigation fails, just close the window
                Window? parentWindow = Window.GetWindow(this);
                parentWindow?.Close();
            }
        }
    }
}
