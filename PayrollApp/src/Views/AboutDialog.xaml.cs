/*
 * Fills the name and version fields from the running assembly's name when the dialog is built; OK
 * closes it with a true result.
 */
using System.Reflection;
using System.Windows;

namespace PayrollApp.Views
{
    /// <summary>
    /// Shows the program's name and assembly version.
    /// </summary>
    public partial class AboutDialog : Window
    {
        public AboutDialog()
        {
            InitializeComponent();
            var name = Assembly.GetExecutingAssembly().GetName();
            txtName.Text    = name.Name;
            txtVersion.Text = "Version " + name.Version;
        }

        private void OK_Click(object sender, RoutedEventArgs e)
        {
            // Assigning DialogResult also closes a window shown modally.
            DialogResult = true;
        }
    }
}
