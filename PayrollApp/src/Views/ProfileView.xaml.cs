/*
 * Only loads the control's XAML layout; no code beyond that.
 */
using System.Windows.Controls;

namespace PayrollApp.Views
{
    public partial class ProfileView : UserControl
    {
        public ProfileView()
        {
            InitializeComponent();
        }
    }
}
