using HandyControl.Tools;
using System.Windows;
using System.Windows.Input;

namespace PayrollApp.Database
{
    /// <summary>
    /// Interaction logic for MainDBWindow.xaml
    /// </summary>
    public partial class MainDBWindow : Window
    {
        public MainDBWindow()
        {
            // Language is set before InitializeComponent so controls created from XAML pick it up.
            ConfigHelper.Instance.SetLang("en");
            InitializeComponent();
        }

        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            // Navigation waits for Loaded so that ParentFrame exists when the setup page is shown.
            ParentFrame.Navigate(new MySQLPage());
        }

        private void StackPanel_MouseDown(object sender, MouseButtonEventArgs e)
        {
            // The window has no system title bar, so the header row acts as the drag handle.
            // DragMove requires the left button to be pressed, hence the button check.
            if (e.ChangedButton == MouseButton.Left) DragMove();
        }

        private void Close_Click(object sender, RoutedEventArgs e)
        {
            Close();
        }
    }
}
