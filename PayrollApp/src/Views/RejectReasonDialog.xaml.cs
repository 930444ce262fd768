using System.Windows;

namespace PayrollApp.Views
{
    /// <summary>
    /// Dialog for capturing an optional rejection reason.
    /// Reads the reason text from the TextBox and closes with
    /// DialogResult=true (Confirm) or false/null (Cancel).
    /// </summary>
    public partial class RejectReasonDialog : Window
    {
        /// <summary>
        /// The rejection reason the admin typed. Null or empty if omitted.
        /// </summary>
        public string? Reason { get; private set; }

        public RejectReasonDialog()
        {
            InitializeComponent();
        }

        private void Confirm_Click(object sender, RoutedEventArgs e)
        {
            // Reason is set only on Confirm, so Cancel leaves it null. Trimming turns
            // whitespace-only input into an empty string.
            Reason = ReasonBox.Text?.Trim();
            DialogResult = true;
        }

        private void Cancel_Click(object sender, RoutedEventArgs e)
        {
            // Setting DialogResult also closes the window and makes ShowDialog return false.
            DialogResult = false;
        }
    }
}
