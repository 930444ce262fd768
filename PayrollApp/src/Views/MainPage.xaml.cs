using PayrollApp.ViewModels;
using System.Windows;
using System.Windows.Controls;

namespace PayrollApp.Views
{
    /// <summary>
    /// Header, role-dependent navigation and the current screen of MainViewModel. With no screen
    /// chosen the header alone is the dashboard.
    /// </summary>
    public partial class MainPage : Page
    {
        public MainPage()
        {
            InitializeComponent();
            DataContext = new MainViewModel();
        }

        private void Page_Loaded(object sender, RoutedEventArgs e)
        {
            // Empties the journal so Back cannot return to the sign-in page, as LoginView does.
            while (NavigationService?.CanGoBack == true)
                NavigationService.RemoveBackEntry();
        }
    }
}
