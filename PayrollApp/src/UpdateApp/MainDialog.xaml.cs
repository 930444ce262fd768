/*
 * Hosts the updater pages in a frame that opens on MainUpdatePage, and lets the user drag the
 * window by its stack panel with the left mouse button.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace PayrollApp.UpdateApp
{
    /// <summary>
    /// Interaction logic for MainDialog.xaml
    /// </summary>
    public partial class MainDialog : Window
    {
        public MainDialog()

        {
            InitializeComponent();

           

            DialogFrame.Navigate(new MainUpdatePage());
        }
        private void StackPanel_MouseDown(object sender, MouseButtonEventArgs e)
        {
            // DragMove works only while the left button is held down, so other buttons are
            // ignored.
            if (e.ChangedButton == MouseButton.Left) DragMove();
        }
    }
}
