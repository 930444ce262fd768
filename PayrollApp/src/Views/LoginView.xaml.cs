/*
 * Code-behind for the sign-in page. It creates a LoginViewModel as its DataContext, copies the
 * PasswordBox text into it and runs its LoginCommand, then navigates to MainPage when the view
 * model raises LoginSuccess. A Sign In click first test-opens a MySQL connection and stops with an
 * error box if that fails. Every attempt that reaches the command then runs CheckLicense.
 */
using HandyControl.Controls;
using MySql.Data.MySqlClient;
using PayrollApp.Activation;
using PayrollApp.Database;
using PayrollApp.ViewModels;
using System;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Reflection;
using System.Windows;
using System.Windows.Input;
using System.Windows.Threading;

namespace PayrollApp.Views
{
    public partial class LoginView : System.Windows.Controls.Page
    {
        /// <summary>
        /// Null whenever DataContext holds something other than a LoginViewModel, which is why each
        /// caller checks for null before using it.
        /// </summary>
        private LoginViewModel VM => DataContext as LoginViewModel;

        public LoginView()
        {
            InitializeComponent();
            DataContext = new LoginViewModel();

            if (VM != null)
            {
                // The view model decides whether login succeeded; this page only reacts by
                // navigating.
                VM.LoginSuccess += OnLoginSuccess;
            }
        }

        private void Page_Loaded(object sender, RoutedEventArgs e)
        {
            txtVersion.Text = "Version " + Assembly.GetExecutingAssembly().GetName().Version;

            // Empties the navigation journal so Back cannot return to pages shown before sign-in.
            while (NavigationService?.CanGoBack == true)
            {
                NavigationService?.RemoveBackEntry();
            }

            txtUserName.Focus();
        }

        private void SignIn_Click(object sender, RoutedEventArgs e)
        {
            // The fallback string is used only when the factory returns null.
            string conn = ConnectionFactory.GetSqlConnection()
                ?? "Server=localhost;Port=3306;Database=payroll_db;Uid=root;Pwd=;CharSet=utf8mb4;Convert Zero Datetime=True;Allow Zero Datetime=True;TreatTinyAsBoolean=False;";

            // A failed test open aborts before the login command runs, so credentials are never
            // checked without a reachable database.
            if (!CanConnectToMySql(conn))
            {
                HandyControl.Controls.MessageBox.Show(
                    "Cannot connect to MySQL database.\nPlease check your connection and try again.",
                    "Database Error",
                    MessageBoxButton.OK,
                    MessageBoxImage.Error);
                return;
            }

            TryLogin();
        }

        // 🔹 Check MySQL connectivity
        private bool CanConnectToMySql(string connStr)
        {
            try
            {
                // The using declaration disposes the connection when the method exits, so the test
                // connection is closed on both the success and failure paths.
                using var conn = new MySqlConnection(connStr);
                conn.Open();
                return true;
            }
            catch
            {
                // Any exception counts as unreachable, and its details are discarded.
                return false;
            }
        }

        private void PasswordBox_KeyDown(object sender, KeyEventArgs e)
        {
            // Pressing Return calls TryLogin directly, so the connectivity check in SignIn_Click
            // is not run on this path.
            if (e.Key == Key.Return)
                TryLogin();
        }

        private void Field_KeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Return)
                TryLogin();
        }

        private void TryLogin()
        {
            if (VM == null)
                return;

            // PasswordBox.Password cannot be data-bound, so it is copied by hand before the
            // command runs.
            VM.PasswordClear = PasswordBox.Password;
            VM.LoginCommand.Execute(null);

            // Runs after every attempt that has a view model, whatever the outcome, because
            // nothing here checks the result.
            BuyNow();
        }

        private void OnLoginSuccess()
        {
            // Requires the page to be hosted in a navigation container, since NavigationService is
            // assumed non-null.
            NavigationService!.Navigate(new MainPage());
        }

        private void ForgotPassword_Click(object sender, RoutedEventArgs e)
        {
            var reset = new ResetPassword();
            reset.Show();
        }

        private void Database_Click(object sender, RoutedEventArgs e)
        {
            var dbWindow = new MainDBWindow();
            // ShowDialog blocks until the database window closes, unlike the modeless reset window
            // above.
            dbWindow.ShowDialog();
        }

        private void BuyNow()
        {
            CheckLicense.Run();
        }
    }
}
