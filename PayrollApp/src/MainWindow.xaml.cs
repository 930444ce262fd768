using PayrollApp.Views;
using System.Windows;

namespace PayrollApp
{
    /// <summary>
    /// The application's shell: a frame that shows the sign-in page while nobody is signed in and
    /// the main page once somebody is. LoginWindow opens a new MainWindow after a sign-in, and
    /// MainViewModel.Logout closes this one.
    /// </summary>
    public partial class MainWindow : Window
    {
        public MainWindow()
        {
            InitializeComponent();
            MainFrame.Navigate(AppSession.CurrentUser == null ? new LoginView() : new MainPage());
        }
    }
}
