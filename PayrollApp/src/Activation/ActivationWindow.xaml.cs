using PayrollApp.Database;
using System;
using System.Windows;

namespace PayrollApp.Activation
{
    /// <summary>
    /// Interaction logic for ActivationWindow.xaml: opens on the trial page, which shows how many
    /// payroll entries the program has processed.
    /// </summary>
    public partial class ActivationWindow : Window
    {
        public ActivationWindow()
        {
            InitializeComponent();
            ActivationFrame.Navigate(new TrialPage(CountPayrollEntries()));
        }

        private static int CountPayrollEntries()
        {
            try
            {
                // DoMySQL answers 0 itself when the database cannot be read.
                return DoMySQL.ExecuteScalar<int>("SELECT COUNT(*) FROM payroll_entries");
            }
            catch (TypeInitializationException)
            {
                // No database credentials saved yet, so there is no database to count in.
                return 0;
            }
        }
    }
}
