/*
 * Shows a message given by the caller and closes its hosting window on button click; the
 * constructor stores the text and the Loaded handler writes it into txtMessage.
 */
using System.Windows;
using System.Windows.Controls;

namespace PayrollApp.Activation
{
    /// <summary>
    /// Interaction logic for MessagePage.xaml
    /// </summary>
    public partial class MessagePage: Page
    {
        string message = string.Empty;
        public MessagePage(string message)
        {
            InitializeComponent();
            this.message = message;
        }

        private void Page_Loaded(object sender, RoutedEventArgs e)
        {
            txtMessage.Text = message;
        }
        private void Button_Click(object sender, RoutedEventArgs e)
        {
            Window window = Window.GetWindow(this);
            // GetWindow gives null if the page has no host window, so closing is skipped then.
            if (window != null) { window.Close(); }

        }
    }
}
