/*
 * Window-based sign-in that drives the same LoginViewModel flow as the page version. It copies the
 * password into the view model and runs LoginCommand on a click or on Return. On LoginSuccess it
 * opens MainWindow and closes itself. No database check or license run happens here.
 */
using HandyControl.Controls;
using PayrollApp.ViewModels;
using System.Net.Http;
using System.Windows;
using System.Windows.Input;
using MessageBox = System.Windows.MessageBox;

namespace PayrollApp.Views
{
    public partial class LoginWindow : System.Windows.Window
    {
        private LoginViewModel VM => DataContext as LoginViewModel;

        public LoginWindow()
        {
            InitializeComponent();
            DataContext = new LoginViewModel();

            if (VM != null)
            {
                VM.LoginSuccess += OnLoginSuccess;
            }
        }

        private void SignIn_Click(object sender, RoutedEventArgs e)
        {
            TryLogin();
        }

        private void PasswordBox_KeyDown(object sender, KeyEventArgs e)
        {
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

            // PasswordBox.Password is not bindable, so it is pushed into the view model before
            // each command run.
            VM.PasswordClear = PasswordBox.Password;
            VM.LoginCommand.Execute(null);
        }

        private void OnLoginSuccess()
        {
            var main = new MainWindow();
            main.Show();
            // Makes the new window the application's main window before this one closes, so the
            // app keeps a live main window.
            System.Windows.Application.Current.MainWindow = main;
            Close();
        }
        private void DragBar_MouseDown(object sender, MouseButtonEventArgs e)
        {
            // DragMove needs the left button to be held down, so presses of other buttons are
            // ignored.
            if (e.ChangedButton == MouseButton.Left) DragMove();
        }
    }
}
